' Provides helpers for multivalue strings in which Chr(254), Chr(253) and Chr(252) separate
' attributes, values and sub-values, plus a module of per-user and per-machine settings. Extract,
' Delete, Replace and Insert take 1-based attribute, value and sub-value positions, and each
' passes them to one private core routine that splits or scans the string and rebuilds it. Replace
' and Insert treat -1 at a level as a new field after the last one, and they pad with empty fields
' when a position lies past the end. Insert edits the string in place through mvIndex, mvScan and
' findLast. Those helpers rely on the marks ranking 252 < 253 < 254, so a scan at one level stops
' at any enclosing mark. The delimiter fields are only read, and no call changes instance state.
Imports System.Text

''' <summary>
''' Shared values set when the module is first accessed: the signed-in user name, the machine name,
''' the application title, and a data folder under the user's APPDATA directory.
''' </summary>
Module SELREDEXCommmon
    Public localusername As String = My.User.Name
    Public localhostname As String = My.Computer.Name
    Public appname As String = My.Application.Info.Title
    Public appDir As String = Environ("APPDATA")
    ''' <summary>
    ''' Built from appDir, so it must stay declared after appDir, because module fields initialize
    ''' in declaration order.
    ''' </summary>
    Public xmlFileDir As String = appDir & "\SyreTra\MVSP\"
End Module

Public Class Functions

    ''' <summary>
    ''' Mark characters ranked by code: sub-value 252 &lt; value 253 &lt; attribute 254 &lt; 255.
    ''' The scanning helpers treat any character at or above a level's mark as ending a field at
    ''' that level.
    ''' </summary>
    Dim sm As String = Chr(255)
    Dim am As String = Chr(254)
    Dim vm As String = Chr(253)
    Dim svm As String = Chr(252)

    ''' <summary>
    ''' Returns attribute amc (1-based). A zero or negative amc gives an empty string, and so does
    ''' an amc past the last attribute, because ExtractCore catches the out-of-range index.
    ''' </summary>
    Public Function Extract(ByVal instr As String, ByVal amc As Integer) As String
        If amc > 0 Then
            Extract = ExtractCore(instr, am, amc)
        Else
            Extract = ""
        End If
    End Function

    ''' <summary>
    ''' Narrows in two steps, first the attribute and then the value inside it. Example, writing ^
    ''' for Chr(254) and ] for Chr(253): Extract("A^B]C", 2, 2) takes "B]C" and returns "C". A zero
    ''' at either level gives an empty string.
    ''' </summary>
    Public Function Extract(ByVal instr As String, ByVal amc As Integer, ByVal vmc As Integer) As String
        If amc = 0 Or vmc = 0 Then
            Extract = ""
        Else
            Dim aminstr As String = ""
            aminstr = ExtractCore(instr, Chr(254), amc)
            Extract = ExtractCore(aminstr, Chr(253), vmc)
        End If
    End Function

    ''' <summary>
    ''' A negative position is not rejected here; it falls out of range in ExtractCore and also
    ''' yields an empty string.
    ''' </summary>
    Public Function Extract(ByVal instr As String, ByVal amc As Integer, ByVal vmc As Integer, ByVal svc As Integer) As String
        If amc = 0 Or vmc = 0 Or svc = 0 Then
            Extract = ""
        Else
            Dim aminstr As String = ""
            aminstr = ExtractCore(instr, Chr(254), amc)
            aminstr = ExtractCore(aminstr, Chr(253), vmc)
            Extract = ExtractCore(aminstr, Chr(252), svc)
        End If
    End Function

    ''' <summary>
    ''' Splits on delim with the VB Split function, which accepts a multi-character delimiter, and
    ''' returns element dpos counted from 1. Any out-of-range index, including zero or negative, is
    ''' caught and turned into an empty string, so callers never see an exception for a missing
    ''' field.
    ''' </summary>
    Private Function ExtractCore(ByVal instr As String, ByVal delim As String, ByVal dpos As Integer) As String
        Try
            Dim splitoutput() As String = Split(instr, delim)
            dpos -= 1
            Try
                ExtractCore = splitoutput(dpos)
                splitoutput = Nothing

            Catch e As Exception
                'For purposes of matching with Multivalue Functions dim range issues are circumvented
                ExtractCore = ""
                splitoutput = Nothing

            End Try
            'return the selected array element
        Catch e As Exception

            ExtractCore = ""
        End Try


    End Function

    ''' <summary>
    ''' A 0 for a level means that level is not addressed, and DeleteCore picks its branch from
    ''' which levels are zero.
    ''' </summary>
    Public Function Delete(ByVal instr As String, ByVal amc As Integer) As String
        Delete = DeleteCore(instr, amc, 0, 0)
    End Function
    Public Function Delete(ByVal instr As String, ByVal amc As Integer, ByVal vmc As Integer) As String
        Delete = DeleteCore(instr, amc, vmc, 0)
    End Function
    Public Function Delete(ByVal instr As String, ByVal amc As Integer, ByVal vmc As Integer, ByVal svc As Integer) As String
        Delete = DeleteCore(instr, amc, vmc, svc)
    End Function

    ''' <summary>
    ''' Removes one attribute, value or sub-value together with its separating mark and rebuilds the
    ''' rest unchanged. With only amc positive it removes an attribute. With amc and vmc positive
    ''' and svc zero it removes a value. Every other combination goes to the sub-value branch, where
    ''' a zero or negative position never matches index amc - 1, vmc - 1 or svc - 1, so the string
    ''' comes back unchanged.
    ''' </summary>
    Private Function DeleteCore(ByVal instr As String, ByVal amc As Integer, ByVal vmc As Integer, ByVal svc As Integer) As String
        Dim outstr = ""
        Dim startpos As Integer = 0
        Dim endpos As Integer = 0
        If amc > 0 And vmc = 0 And svc = 0 Then
            ' Fast path for the first attribute: keep everything after the first attribute mark.
            ' With no mark, the whole string was attribute 1 and the result is empty.
            If amc = 1 Then
                startpos = 1
                endpos = instr.IndexOf(Chr(254))
                If endpos = -1 Then
                    outstr = ""
                Else
                    ' Mid is 1-based, so endpos + 2 is the first character after the mark found at
                    ' 0-based endpos.
                    outstr = Mid(instr, endpos + 2, Len(instr))
                End If
            Else
                Dim count As Integer = 0
                Dim InArray() As String = instr.Split(Chr(254))
                ' Copies every attribute except index amc - 1, with a mark before each kept one
                ' except the first. Index 0 is always kept here because amc is at least 2. Example
                ' with ^ as the attribute mark: "A^B^C" and amc 2 give "A^C". An amc past the last
                ' attribute returns the input rebuilt unchanged.
                For count = 0 To InArray.GetUpperBound(0)
                    If count <> amc - 1 Then
                        If count > 0 Then
                            outstr = outstr & Chr(254) & InArray(count)
                        Else
                            outstr = InArray(count)
                        End If
                    End If
                Next
                InArray = Nothing
                count = Nothing
                startpos = 0
                endpos = 0
            End If
        ElseIf amc > 0 And vmc > 0 And svc = 0 Then
            Dim amcount As Integer = 0
            Dim VMCount As Integer = 0
            Dim InAMArray() As String = instr.Split(Chr(254))
            Dim InVMArray() As String
            ' Delete value marks under the specified attribute mark
            For amcount = 0 To InAMArray.GetUpperBound(0)
                If amcount <> amc - 1 Then
                    If amcount > 0 Then
                        outstr = outstr & Chr(254) & InAMArray(amcount)
                    Else
                        outstr = InAMArray(amcount)
                    End If
                Else
                    ' The target attribute is written value by value, with a value mark after each
                    ' kept value. Its attribute mark is added once, at the first value, so an
                    ' attribute left empty still keeps its place.
                    InVMArray = InAMArray(amcount).Split(Chr(253))
                    For VMCount = 0 To InVMArray.GetUpperBound(0)
                        If VMCount = 0 And amcount > 0 Then
                            outstr = outstr & Chr(254)
                        End If
                        If VMCount <> vmc - 1 Then
                            outstr = outstr & InVMArray(VMCount) & Chr(253)
                        End If
                    Next
                    ' Drops the value mark left after the last kept value. Example with ^ and ]
                    ' for attribute and value marks: "A^X]Y]Z^C" with amc 2 and vmc 2 gives
                    ' "A^X]Z^C".
                    If outstr.EndsWith(Chr(253)) Then outstr = outstr.Remove(outstr.Length - 1)
                End If
            Next
        Else

            Dim amcount As Integer = 0
            Dim vmcount As Integer = 0
            Dim InAMArray() As String = instr.Split(Chr(254))
            Dim InVMArray() As String
            Dim InSVMArray() As String
            For amcount = 0 To InAMArray.GetUpperBound(0)
                If amcount <> amc - 1 Then
                    If amcount > 0 Then
                        outstr = outstr & Chr(254) & InAMArray(amcount)
                    Else
                        outstr = InAMArray(amcount)
                    End If
                Else
                    InVMArray = InAMArray(amcount).Split(Chr(253))
                    For vmcount = 0 To InVMArray.GetUpperBound(0)
                        If vmcount = vmc - 1 Then
                            InSVMArray = InVMArray(vmcount).Split(Chr(252))
                            ' Drops the sub-value at index svc - 1 through the index overload of
                            ' Where and rejoins the rest with the sub-value mark. A sub-value
                            ' position past the end leaves the value unchanged.
                            InVMArray(vmcount) = String.Join(Chr(252), InSVMArray.Where(Function(sv, svcount) svcount <> svc - 1))
                        End If
                    Next
                    ' Writes the attribute mark first, then the target attribute with its values
                    ' rejoined, so values other than vmc pass through unchanged.
                    If amcount > 0 Then outstr = outstr & Chr(254)
                    outstr = outstr & String.Join(Chr(253), InVMArray)
                End If
            Next


        End If
        DeleteCore = outstr
    End Function


    ''' <summary>
    ''' Counts occurrences of delimiter with repeated IndexOf, resuming one character past each hit.
    ''' An empty string gives 0.
    ''' </summary>
    Function Count(ByVal array As String, ByVal delimiter As Char) As Integer

        Dim commas As Integer = 0
        Dim nextComma As Integer = 0
        Dim quit As Integer = 0

        While quit = 0
            nextComma = array.IndexOf(delimiter, nextComma)
            If nextComma > -1 Then
                commas += 1
                nextComma += 1
            Else
                quit = 1
            End If

        End While

        Count = commas

    End Function

    ''' <summary>
    ''' Uses the same scan as Count but returns the number of fields, which is the delimiter count
    ''' plus one for a non-empty string. Example: "A]B]C" with the value mark gives 2 + 1 = 3. An
    ''' empty string gives 0, while a lone delimiter gives 2.
    ''' </summary>
    Function Dcount(ByVal array As String, ByVal delimiter As Char) As Integer

        Dim commas As Integer = 0
        Dim nextComma As Integer = 0
        Dim quit As Integer = 0

        While quit = 0
            nextComma = array.IndexOf(delimiter, nextComma)
            If nextComma > -1 Then
                commas += 1
                nextComma += 1
            Else
                quit = 1
            End If

        End While

        If array <> "" Then commas += 1

        Dcount = commas

    End Function


    ''' <summary>
    ''' Replaces every occurrence of oldstr anywhere in the string through the VB Replace function,
    ''' without regard to marks.
    ''' </summary>
    Public Function Swap(ByVal array As String, ByVal oldstr As String, ByVal newstr As String) As String
        Swap = Strings.Replace(array, oldstr, newstr)
    End Function

    ''' <summary>
    ''' Returns the piece at position (1-based) of instr split on an arbitrary, possibly
    ''' multi-character delimiter. A position of 0, a negative position or one past the end gives an
    ''' empty string.
    ''' </summary>
    Function Field(ByVal instr As String, ByVal delimiter As String, ByVal position As Integer) As String

        If position = 0 Then
            Field = ""
        Else
            Dim fields As String = ""

            ' get the requested group
            Field = ExtractCore(instr, delimiter, position)


        End If

    End Function

    ''' <summary>
    ''' Insert shifts existing fields to make room, whereas Replace overwrites. A 0 for vmc or svc
    ''' makes the value go in at the higher level.
    ''' </summary>
    Public Function Insert(ByVal instr As String, ByVal amc As Integer, ByVal value As String) As String
        Insert = insertcore(instr, amc, 0, 0, value)
    End Function
    Public Function Insert(ByVal instr As String, ByVal amc As Integer, ByVal vmc As Integer, ByVal value As String) As String
        Insert = insertcore(instr, amc, vmc, 0, value)
    End Function
    Public Function Insert(ByVal instr As String, ByVal amc As Integer, ByVal vmc As Integer, ByVal svc As Integer, ByVal value As String) As String
        Insert = insertcore(instr, amc, vmc, svc, value)
    End Function

    Public Function Replace(ByVal instr As String, ByVal amc As Integer, ByVal value As String) As String
        Replace = ReplaceCore(instr, amc, 0, 0, value)
    End Function
    Public Function Replace(ByVal instr As String, ByVal amc As Integer, ByVal vmc As Integer, ByVal value As String) As String
        Replace = ReplaceCore(instr, amc, vmc, 0, value)
    End Function
    Public Function Replace(ByVal instr As String, ByVal amc As Integer, ByVal vmc As Integer, ByVal svc As Integer, ByVal value As String) As String
        Replace = ReplaceCore(instr, amc, vmc, svc, value)
    End Function

    ''' <summary>
    ''' Overwrites the field at the given positions and returns the rebuilt string, padding with
    ''' empty attributes, values or sub-values when a position lies past the end. A vmc of 0 selects
    ''' attribute-level replacement, and svc is then ignored. A -1 at a level appends a new field
    ''' there. The string is split into lists level by level, the target element is swapped, and the
    ''' lists are joined back with the matching marks.
    ''' </summary>
    Private Function ReplaceCore(ByVal darray As String, ByVal amc As Integer, ByVal vmc As Integer, ByVal svc As Integer, ByVal value As String) As String
        Dim resultdstring As New System.Text.StringBuilder
        Dim resultdarray As New ArrayList
        Dim i As Integer = 0
        Dim tempstring As String = ""
        Dim resultvmstring As New StringBuilder
        Dim inAMArray() As String
        Dim inAMCount As Integer
        Dim inVMArray() As String
        Dim inVMCount As Integer = 0
        Dim tempvmarray As New ArrayList

        If vmc = 0 Then
            If amc = -1 Then
                ' Appends a new attribute after a fresh mark, so an empty input gives an empty
                ' first attribute followed by value.
                darray &= (am & value)
                resultdstring = Nothing
                inAMArray = Nothing
                inAMCount = 0
                i = 0
                ReplaceCore = darray
            Else

                Dim somethingchanged As Boolean = False

                inAMArray = darray.Split(am)
                inAMCount = inAMArray.GetUpperBound(0)
                ' An amc within the existing attributes swaps that attribute. An amc of 0, or a
                ' negative amc other than -1, matches no index, and the string comes back
                ' unchanged.
                If amc <= inAMCount + 1 Then
                    For i = 0 To inAMCount
                        If (i + 1) = amc Then
                            If i > 0 Then resultdstring.Append((am))
                            resultdstring.Append((value))
                        Else
                            If i > 0 Then resultdstring.Append((am))
                            resultdstring.Append((inAMArray(i)))
                        End If
                    Next
                    ReplaceCore = resultdstring.ToString
                Else
                    'expand darray
                    resultdstring.Append(darray)
                    'Add requisite amcs
                    For i = (inAMCount + 2) To amc
                        ' Adds amc - (inAMCount + 1) marks so value lands at attribute amc.
                        ' Example with ^ as the attribute mark: "A^B" has inAMCount 1, so amc 4
                        ' adds marks for i = 3 and 4, giving "A^B^^value".
                        resultdstring.Append(am)
                    Next
                    resultdstring.Append(value)
                    ReplaceCore = resultdstring.ToString
                End If
                resultdstring = Nothing
                inAMArray = Nothing
                inAMCount = 0
                i = 0
                somethingchanged = False
            End If

        Else
            'VMC > 0
            If svc = 0 Then

                inAMArray = darray.Split(am)
                inAMCount = inAMArray.GetUpperBound(0)

                For i = 0 To inAMCount
                    resultdarray.Add(inAMArray(i))

                Next i
                ' -1 appends an empty attribute and points amc at it, so the value-level code
                ' below fills it.
                If amc = -1 Then
                    'Add new value after the last am; that new attribute is the one replaced
                    resultdarray.Add("")
                    tempstring = ""
                    amc = resultdarray.Count
                Else
                    ' Pads with empty attributes so index amc - 1 exists. In this branch amc must
                    ' be -1 or at least 1, because amc - 1 is used directly as a list index.
                    If amc > inAMCount Then
                        For i = (inAMCount + 2) To amc
                            resultdarray.Add("")
                        Next
                    End If
                    'Return contents of the requested am
                    tempstring = CType(resultdarray(amc - 1), String)
                End If

                'Process the VMs
                Try
                    inVMArray = tempstring.Split(vm)
                    inVMCount = inVMArray.GetUpperBound(0)

                    ' -1 appends a value mark and value straight onto the attribute text, so an
                    ' empty attribute gets an empty first value before the new one.
                    If vmc = -1 Then
                        tempstring = tempstring & vm & value
                    Else
                        ' A vmc up to one past the last value index overwrites that value. A
                        ' negative vmc other than -1 matches nothing and leaves the values as they
                        ' were.
                        If vmc <= inVMCount + 1 Then
                            'Insert value at the appropriate position
                            For i = 0 To inVMCount
                                If (i + 1) = vmc Then
                                    tempvmarray.Add(value)
                                Else
                                    tempvmarray.Add(inVMArray(i))
                                End If
                            Next
                        Else
                            'There are no existing vms. pad darray with null texts until the VM count is hit
                            tempvmarray.Add(tempstring)
                            ' The whole attribute text stands in for its existing values, followed
                            ' by vmc - inVMCount - 2 blanks and then value. Example with ] as the
                            ' value mark: "X]Y" has inVMCount 1, so vmc 4 adds one blank for i =
                            ' 4, giving "X]Y]]value".
                            For i = (inVMCount + 3) To vmc
                                tempvmarray.Add("")
                            Next
                            tempvmarray.Add(value)

                        End If
                    End If
                Catch e As Exception
                    tempvmarray.Add(tempstring)
                End Try

                'spin through array adding vms to the tempstring
                If vmc <> -1 Then
                    For i = 0 To tempvmarray.Count - 1
                        If i = 0 Then
                            resultvmstring.Append(tempvmarray(i))
                        Else
                            resultvmstring.Append(vm)
                            resultvmstring.Append(tempvmarray(i))
                        End If
                    Next
                    ' The rebuilt values replace the target attribute. For -1, the already
                    ' extended tempstring is stored instead.
                    resultdarray(amc - 1) = resultvmstring.ToString
                Else
                    'Return value has been computed
                    resultdarray(amc - 1) = tempstring.ToString
                End If
                'Rebuild the document
                For i = 0 To resultdarray.Count - 1
                    If i = 0 Then
                        resultdstring.Append(resultdarray(i))
                    Else
                        resultdstring.Append(am)
                        resultdstring.Append(resultdarray(i))
                    End If
                Next i
            Else
                'Handle svs

                Dim mvstring As String = ""
                Dim inSVMCount As Integer = 0
                Dim tempsvmarray As New ArrayList

                ' Selects and pads the attribute exactly as the value branch does, then repeats
                ' that one level down, so the target value exists before its sub-values are
                ' handled.
                inAMArray = darray.Split(am)
                inAMCount = inAMArray.GetUpperBound(0)

                For i = 0 To inAMCount
                    resultdarray.Add(inAMArray(i))

                Next i
                If amc = -1 Then
                    'Add new value after the last am; that new attribute is the one replaced
                    resultdarray.Add("")
                    tempstring = ""
                    amc = resultdarray.Count
                Else
                    If amc > inAMCount Then
                        For i = (inAMCount + 2) To amc
                            resultdarray.Add("")
                        Next
                    End If
                    'Return contents of the requested am
                    tempstring = CType(resultdarray(amc - 1), String)
                End If

                'Process the VMs
                inVMArray = tempstring.Split(vm)
                inVMCount = inVMArray.GetUpperBound(0)
                For i = 0 To inVMCount
                    tempvmarray.Add(inVMArray(i))
                Next
                ' -1 for vmc adds an empty value and targets it, so svc then applies inside a new
                ' last value.
                If vmc = -1 Then
                    'Return blank string; the new value is the one replaced
                    tempvmarray.Add("")
                    mvstring = ""
                    vmc = tempvmarray.Count
                Else
                    If vmc > inVMCount Then
                        For i = (inVMCount + 2) To vmc
                            tempvmarray.Add("")
                        Next
                    End If
                    'Return contents of the requested vm
                    mvstring = CType(tempvmarray(vmc - 1), String)
                End If


                'Process the SVs
                Dim inSVMArray() As String
                Try
                    inSVMArray = mvstring.Split(svm)
                    inSVMCount = inSVMArray.GetUpperBound(0)

                    ' -1 for svc copies the existing sub-values and adds value as a new last one.
                    If svc = -1 Then
                        'process svs
                        For i = 0 To inSVMCount
                            tempsvmarray.Add(inSVMArray(i))
                        Next
                        tempsvmarray.Add(value)

                    Else
                        If svc <= inSVMCount + 1 Then
                            'Insert value at the appropriate position
                            For i = 0 To inSVMCount
                                If (i + 1) = svc Then
                                    tempsvmarray.Add(value)
                                Else
                                    tempsvmarray.Add(inSVMArray(i))
                                End If
                            Next
                        Else
                            'There are no existing svs. pad darray with null svs until the SV count is hit
                            tempsvmarray.Add(mvstring)
                            ' Padding mirrors the value level: the whole value text, then svc -
                            ' inSVMCount - 2 blanks, then value.
                            For i = (inSVMCount + 3) To svc
                                tempsvmarray.Add("")
                            Next
                            tempsvmarray.Add(value)

                        End If
                    End If
                Catch e As Exception
                    tempvmarray.Add(mvstring)
                End Try

                'spin through array adding svs to the resultsvmstring
                For i = 0 To tempsvmarray.Count - 1
                    If i = 0 Then
                        resultvmstring.Append(tempsvmarray(i))
                    Else
                        resultvmstring.Append(svm)
                        resultvmstring.Append(tempsvmarray(i))
                    End If
                Next i
                ' The rebuilt sub-values replace the target value. The values are then rejoined
                ' into the attribute, and the attributes into the result.
                tempvmarray(vmc - 1) = resultvmstring.ToString
                'The amcstring consists of vms. Fix the current vm with the new vm value
                Dim amcstring As New StringBuilder
                For i = 0 To tempvmarray.Count - 1
                    If i = 0 Then
                        amcstring.Append(tempvmarray(i))
                    Else
                        amcstring.Append(vm)
                        amcstring.Append(tempvmarray(i))
                    End If
                Next i

                resultdarray(amc - 1) = amcstring.ToString

                'Rebuild the document
                For i = 0 To resultdarray.Count - 1
                    If i = 0 Then
                        resultdstring.Append(resultdarray(i))
                    Else
                        resultdstring.Append(am)
                        resultdstring.Append(resultdarray(i))
                    End If
                Next i
            End If
            ' Both the value and sub-value branches end here, and the variables cleared afterwards
            ' do not affect the returned string.
            ReplaceCore = resultdstring.ToString

            'clear out main objects and variables
            resultdarray = Nothing
            resultdstring = Nothing
            inAMArray = Nothing
            inAMCount = Nothing
            i = Nothing
            tempstring = Nothing
            resultvmstring = Nothing
            inVMArray = Nothing
            inVMCount = Nothing
            tempvmarray = Nothing

        End If

    End Function

    ''' <summary>
    ''' Inserts value as a new field at the given positions and shifts later fields, walking the
    ''' string once from the attribute level down. pos tracks where the target field begins, dlim
    ''' holds the mark of the level being handled and totin holds the three positions. A positive
    ''' position is located with mvIndex and padded with any missing marks, a negative one appends
    ''' after the last field at that level, and a zero ends the descent. Finally the value is
    ''' spliced in at pos, with a separating mark when existing data follows.
    ''' </summary>
    Private Function insertcore(ByVal darray As String, ByVal amc As Integer, ByVal vmc As Integer, ByVal svc As Integer, ByVal value As String) As String

        'this function will insert a value into the d3 style mv string
        'it will expand the 3 levels of amc, vmc, svc values, but will not go beyond them.
        'this version will not disturb existing fields after it has inserted the new field

        Dim dlim As Char = Chr(254)
        ' Kept equal to the current length of returnstring, because the negative-position scan is
        ' bounded by it.
        Dim dlen As Integer
        Dim returnstring As String
        Dim i As Integer
        ' Set once marks were added at attribute level, which means the target attribute is new. A
        ' zero vmc then still lets a non-zero svc be processed.
        Dim committed As Boolean
        Dim pos As Integer
        Dim totin(2) As Integer
        Dim count As Integer
        Dim result As String
        Dim lastpos As Integer

        dlen = Len(darray)
        result = ""

        pos = 0
        committed = False

        returnstring = darray

        totin(0) = amc
        totin(1) = vmc
        totin(2) = svc

        i = 0
        Do While i < 3
            ' A zero position stops the walk, except a zero vmc after a new attribute was created.
            ' In that case the mark steps down to the value level, and the end of the pass steps
            ' it to the sub-value level when svc is non-zero.
            If totin(i) = 0 Then
                If Not (i = 1 And committed) Then Exit Do
                Select Case dlim
                    Case Chr(253)
                        dlim = Chr(252)
                    Case Chr(254)
                        dlim = Chr(253)
                End Select
            End If
            If totin(i) > 0 Then
                Dim dstr As String
                count = totin(i)
                ' mvIndex decrements count by reference for each mark it passes, so what remains
                ' is how many marks are missing before the target field.
                pos = mvIndex(pos, dlim, count, returnstring)
                ' A non-zero remainder means the target lies past the end of its enclosing field,
                ' so that many marks are inserted at pos and pos moves past them. Example with ^
                ' as the attribute mark: "A" with amc 3 leaves count 2, giving "A^^" with pos 3.
                If count Then
                    dstr = ""
                    For lastpos = 0 To count - 1
                        dstr = dstr & dlim
                    Next
                    returnstring = returnstring.Substring(0, pos) & dstr & returnstring.Substring(pos)
                    dlen = returnstring.Length
                    pos = pos + count
                    If dlim = Chr(254) Then committed = True
                End If
            ElseIf totin(i) < 0 Then
                ' Negative position: find where the last field at this level begins (lastdlim),
                ' stopping at an enclosing mark, then move forward to that field's end.
                Dim lastdlim As Integer
                lastpos = pos
                pos = pos - 1
                Do
                    pos = pos + 1
                    lastdlim = pos
                    pos = mvScan(pos, dlim, returnstring)
                    If pos <> -1 Then
                        If CType(returnstring.Substring(pos, 1), String) > CType(dlim, String) Then Exit Do
                    End If
                Loop Until pos = -1
                pos = lastdlim
                While pos < dlen
                    If CType(returnstring.Substring(pos, 1), String) >= CType(dlim, String) Then Exit While
                    pos = pos + 1
                End While
                ' A mark is added only if the scan moved past where it began. Example with ^ as
                ' the attribute mark: "A^B" with amc -1 ends at 3, so "A^B^" is built and the
                ' result is "A^B^X". An empty string adds no mark, and the result is just the
                ' value.
                If pos > lastpos Then
                    returnstring = returnstring.Substring(0, pos) & CType(dlim, String) & returnstring.Substring(pos)
                    dlen = dlen + 1
                    pos = pos + 1
                End If
            End If
            i = i + 1
            ' The mark steps down a level only if the next position is addressed; a zero there is
            ' handled at the top of the loop.
            If i < 3 Then
                If totin(i) <> 0 Then
                    Select Case dlim
                        Case Chr(253)
                            dlim = Chr(252)
                        Case Chr(254)
                            dlim = Chr(253)
                    End Select
                End If
            End If
        Loop
        result = returnstring.Substring(0, pos)
        result = result & value
        If Not (pos = -1) And pos < returnstring.Length Then
            ' A separating mark is added only when data below this level follows. If a mark at or
            ' above dlim is already at pos, the value takes that empty slot. Example with ^ as the
            ' attribute mark and amc 2: "A^B^C" gives "A^X^B^C", while "A^^C" gives "A^X^C".
            If CType(returnstring.Substring(pos, 1), String) < CType(dlim, String) Then
                result = result & CType(dlim, String)
            End If
            result = result & returnstring.Substring(pos)
        End If

        insertcore = result

    End Function

    ''' <summary>
    ''' Returns the first index at or after pos whose character code is at least that of c. A mark
    ''' of this level, any enclosing mark, or a data character with so high a code stops the scan.
    ''' Returns -1 if nothing is found before the end.
    ''' </summary>
    Private Function mvScan(ByVal pos As Integer, ByVal c As Char, ByRef m_array As String) As Integer
        Dim len As Integer
        len = m_array.Length

        mvScan = pos

        While mvScan < len
            If Asc(m_array.Substring(mvScan, 1)) >= Asc(c) Then
                Exit While
            End If
            mvScan = mvScan + 1
        End While

        ' Reaching the end is converted to -1, so callers can tell "no mark" apart from a mark at
        ' a real index.
        If mvScan = len Then mvScan = -1

    End Function

    ''' <summary>
    ''' Moves forward from start past m_cnt - 1 marks of type c and returns the index where field
    ''' m_cnt begins. m_cnt is ByRef and comes back as the number of marks still missing. It stops
    ''' early at an enclosing mark, or at the string end through findLast when no mark remains.
    ''' Example with ^ as c: "A^B^C" with m_cnt 2 returns 2 with m_cnt 0, and m_cnt 4 returns 5 with
    ''' m_cnt 1.
    ''' </summary>
    Private Function mvIndex(ByVal start As Integer, ByVal c As Char, ByRef m_cnt As Integer, ByRef m_array As String) As Integer

        'this function uses a count (m_cnt) parameter and scans the string for the nth position of the flag supplied
        'it will return an integer that represnts the position in the string that the flag was found.

        Dim pos As Integer
        Dim len As Integer
        Dim t As Integer

        'set the pointer to the current position
        pos = start
        len = m_array.Length

        'if the count is greater than 0 then scan the string forward looking for the flags
        If m_cnt > 0 Then
            ' Starts one back because the loop increments first, so each pass steps over the mark
            ' just found onto the first character of the next field.
            pos = pos - 1
            Do
                pos = pos + 1
                m_cnt = m_cnt - 1
                If m_cnt > 0 Then
                    t = mvScan(pos, c, m_array)
                    If t = -1 Then
                        pos = findLast(pos, c, m_array)
                        Exit Do
                    End If
                    pos = t
                    ' An enclosing mark ends the search with m_cnt still positive, leaving pos on
                    ' that mark so the caller pads in front of it.
                    If CType(m_array.Substring(pos, 1), String) > CType(c, String) Then Exit Do
                End If
            Loop Until m_cnt <= 0 Or pos = -1
            'if the count is less than 0 then scan the string backwards looking for the flags
        ElseIf m_cnt < 0 Then
            pos = findLast(pos, c, m_array)
        End If

        mvIndex = pos

    End Function

    ''' <summary>
    ''' Walks across marks of level c until an enclosing mark or the end. It then returns the first
    ''' index, counting from one before the last stretch scanned, whose character is at or above c,
    ''' or the string length if there is none. When no mark at or above c lies at or after pos, as
    ''' in mvIndex's forward search, the result is the string length. A pos at or past the length is
    ''' returned as is.
    ''' </summary>
    Private Function findLast(ByVal pos As Integer, ByVal c As Char, ByRef m_array As String) As Integer

        Dim pos2 As Integer
        Dim len As Integer

        len = m_array.Length

        If pos < len Then
            ' find the end of the subvalued section
            Do
                pos = pos + 1
                pos2 = pos
                pos = mvScan(pos, c, m_array)
                If pos <> -1 Then
                    If CType(m_array.Substring(pos, 1), String) > CType(c, String) Then Exit Do
                End If
            Loop Until pos = -1

            'next find the first flag
            pos = pos2 - 1
            Do While pos < len
                If CType(m_array.Substring(pos, 1), String) >= CType(c, String) Then Exit Do
                pos = pos + 1
            Loop
        End If

        findLast = pos

    End Function

End Class
