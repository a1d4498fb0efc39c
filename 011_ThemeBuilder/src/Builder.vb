''' <summary>
''' Builds a theme folder by recoloring the dbdefault template. buildTheme pairs each color code in
''' the given theme node with the dbdefault color of the same code and passes the pairs to
''' setColors. setColors stages the result in a GUID-named folder, rewrites theme.css by text
''' replacement and has BuildImages redraw every template image around a base color through
''' getColorMap. The staged folder then replaces any folder named after the theme. All paths come
''' from root, and oXml is reloaded from presetThemes.xml on each buildTheme call.
''' </summary>
Public Class Builder

    Const q = 5
    Public root As String = "C:\QualeTo\QualeTo\"
    Dim oXml As New Xml.XmlDocument
    '<<summary>>
    '  Skapar nytt tema baserat på <c>dbdefault</c> Skapade färger anges i XmlNode Theme
    '<</summary>>
    '<param name="theme">noden <c>theme</c>i presetThemes.xml </param>

    Public Sub buildTheme(ByVal theme As Xml.XmlNode)

        Dim vcl As String
        Dim pcs As String
        Dim colorNodes As Xml.XmlNodeList

        Dim presetThemesPath As String = root & "css\template\presetThemes.xml"
        oXml.Load(presetThemesPath)

        vcl = ""
        pcs = ""
        colorNodes = theme.SelectNodes("color")
        Dim newCssColor As Xml.XmlNode
        For Each newCssColor In colorNodes
            Dim newCssColorCode As String = newCssColor.Attributes.GetNamedItem("code").InnerText
            Dim newCssColorValue As String = newCssColor.Attributes.GetNamedItem("value").InnerText
            ' The old value comes from the dbdefault color with the same code, so every code in
            ' the theme must exist there; otherwise SelectSingleNode returns Nothing and this line
            ' throws.
            Dim oldCssColorValue As String = oXml.SelectSingleNode("//theme[@name='dbdefault']").SelectSingleNode("color[@code='" & newCssColorCode & "']").Attributes.GetNamedItem("value").InnerText
            ' Each pair is written as old.new after a colon, e.g. ":336699.993366:ffffff.eeeeee".
            ' The pairs keep the order of the theme's color nodes, which BuildImages relies on.
            vcl = vcl & ":" & oldCssColorValue & "." & newCssColorValue
        Next
        ' Removes the leading colon added by the first pair.
        vcl = Mid(vcl, 2)
        ' setColors splits this string on commas, so a theme name containing a comma would shift
        ' the fields.
        pcs = "dbdefault," & theme.Attributes.GetNamedItem("name").InnerText & "," & vcl
        setColors(pcs)

    End Sub

    Private Sub setColors(ByVal indata As String)

        Dim cssNameOld As String
        Dim cssNameNew As String
        Dim vcpairs As String
        Dim arrdata() As String = Split(indata, ",")
        cssNameOld = arrdata(0)
        cssNameNew = arrdata(1)
        ' The staging folder gets a GUID name without dashes, so the existing theme folder is only
        ' replaced after all output is written.
        Dim nyfil As String = Replace(System.Guid.NewGuid.ToString(), "-", "")
        vcpairs = arrdata(2)

        Dim oldFolderBase = GetMyPath("css/template/dbdefault")
        Dim oldFolderTcss = GetMyPath("css/theme/" & nyfil)
        Dim newFolderBase = GetMyPath("css/theme/" & cssNameNew)
        Dim oldFolderImages = GetMyPath("css/template/dbdefault/images")
        Dim oldFolderImagesT = GetMyPath("css/theme/" & nyfil & "/images")
        Dim oldFileCss = GetMyPath("css/template/dbdefault/theme.css")
        Dim newFileCss = GetMyPath("css/theme/" & nyfil & "/theme.css")

        IO.Directory.CreateDirectory(oldFolderTcss)
        IO.Directory.CreateDirectory(oldFolderImagesT)

        For Each fil As String In IO.Directory.GetFiles(oldFolderImages)
            Dim filu = Replace(fil, oldFolderImages, oldFolderImagesT)
            IO.File.Copy(fil, filu)

        Next

        Dim cssfil As String
        Dim fil_ As IO.StreamReader = IO.File.OpenText(oldFileCss)
        cssfil = fil_.ReadToEnd
        fil_.Close()

        Dim vc() As String = Split(vcpairs, ":")
        Dim fil2 As IO.StreamWriter
        Dim pair As String
        Dim pairParts As String()
        Dim oldColor As String
        Dim newColor As String
        For Each pair In vc
            ' Skips empty entries, such as the one produced when there are no pairs.
            If Len(pair) > 1 Then
                pairParts = Split(pair, ".")
                oldColor = pairParts(0)
                newColor = pairParts(1)
                ' Replacements run in pair order on the whole text. A new color that equals a
                ' later old color is replaced again.
                cssfil = Replace(cssfil, oldColor, newColor)
            End If
        Next

        ' Image URLs now point at the folder named after the theme, which is where the staged
        ' folder ends up after the move.
        cssfil = Replace(cssfil, cssNameOld & "/images", cssNameNew & "/images")

        fil2 = IO.File.CreateText(newFileCss)
        fil2.Write(cssfil)
        fil2.Close()
        ' nyfil is passed as the new name, so the recolored PNGs overwrite the plain copies in the
        ' staging folder.
        BuildImages(oldFolderImages, cssNameOld, nyfil, vc)


        IO.File.SetAttributes(oldFolderTcss, IO.FileAttributes.Normal)
        If IO.Directory.Exists(newFolderBase) Then
            DeleteDirectory(newFolderBase)
        End If
        ' Directory.Move needs the target to be absent, which is why any old theme folder is
        ' deleted first.
        IO.Directory.Move(oldFolderTcss, newFolderBase)
    End Sub

    Private Sub BuildImages(ByVal oldFolderImages, ByVal cssNameOld, ByVal cssNameNew, ByVal vcpairs)

        ' Entries 0 and 5 of the pair list are used, so the theme needs at least six colors in
        ' this order. Entry 5 colors selectdarkbg.png and entry 0 colors every other image.
        Dim vcinorm = vcpairs(5)
        Dim vcibase = vcpairs(0)

        ' Takes the new half of an old.new pair. The leading # is added when the color is
        ' converted.
        Dim newBaseColorText As String = Split(vcinorm, ".")(1)
        Dim newWindowColorText As String = Split(vcibase, ".")(1)

        For Each fil As String In IO.Directory.GetFiles(oldFolderImages)
            Dim filu = Replace(fil, oldFolderImages, GetMyPath("css/theme/" & cssNameNew & "/images"))
            Dim newBaseColor As String = ""
            If InStr(fil, "selectdarkbg.png") > 0 Then
                newBaseColor = newBaseColorText
            Else
                newBaseColor = newWindowColorText
            End If
            createImageFromBaseColor(fil, filu, "#" & newBaseColor)
        Next

    End Sub
    Private Sub createImageFromBaseColor(ByVal filin As String, ByVal filout As String, ByVal baseColorHex As String)
        Dim colormap As New Dictionary(Of Color, Color)
        Dim bm As Bitmap
        Dim col As New ColorConverter
        Dim baseCol As Color = col.ConvertFromString(baseColorHex)
        Dim x As Integer
        Dim col2, col1, color0 As Color
        Dim y As Integer
        colormap = getColorMap(filin, baseCol)

        bm = New Bitmap(filin)
        For x = 0 To bm.Width - 1
            For y = 0 To bm.Height - 1
                col1 = bm.GetPixel(x, y)

                ' Only the red channel is read, so the image is treated as grey, and the level is
                ' floored to a multiple of 5. For example, R=203 gives Int(40.6)=40, which becomes
                ' 200. getColorMap applies the same rounding to the same file, so the key always
                ' exists. Alpha is forced to 255.
                color0 = Color.FromArgb(255, 5 * Int(col1.R / 5), 5 * Int(col1.R / 5), 5 * Int(col1.R / 5))
                col2 = colormap(color0)
                bm.SetPixel(x, y, col2)
            Next y
        Next x
        bm.Save(filout, System.Drawing.Imaging.ImageFormat.Png)
        bm.Dispose()
    End Sub

    Public Function getColorMap(ByVal fil As String, ByVal baseCol As Color) As Dictionary(Of Color, Color)
        Dim colorMap As New Dictionary(Of Color, Color)
        Dim bm As Bitmap
        Dim col0, col1 As Color
        Dim x As Integer
        Dim y, xc As Integer
        Dim rs0 As Double
        Dim gs0 As Double
        Dim bs0 As Double
        Dim rb0 As Double
        Dim gb0 As Double
        Dim bb0 As Double
        Dim r0 As Double
        Dim g0 As Double
        Dim b0 As Double

        Dim col2 As Color
        bm = New Bitmap(fil)
        xc = 0

        For x = 0 To bm.Width - 1
            For y = 0 To bm.Height - 1
                col0 = bm.GetPixel(x, y)
                col1 = Color.FromArgb(255, 5 * Int(col0.R / 5), 5 * Int(col0.R / 5), 5 * Int(col0.R / 5))


                If Not (colorMap.ContainsKey(col1)) Then
                    xc = xc + 1

                    ' The mapping is linear per channel: grey 85 maps to the base color and grey
                    ' 255 maps to white. For base R=51, the slope is 204/170=1.2 and the offset is
                    ' 51-102=-51. Grey 85 gives 51, grey 255 gives 255, and grey 0 gives -51,
                    ' which is clamped to 0.
                    rs0 = (255 - baseCol.R) / 170
                    gs0 = (255 - baseCol.G) / 170
                    bs0 = (255 - baseCol.B) / 170

                    rb0 = baseCol.R - (rs0 * 85)
                    gb0 = baseCol.G - (gs0 * 85)
                    bb0 = baseCol.B - (bs0 * 85)

                    r0 = rb0 + col1.R * rs0
                    g0 = gb0 + col1.G * gs0
                    b0 = bb0 + col1.B * bs0

                    If r0 > 255 Then r0 = 255
                    If g0 > 255 Then g0 = 255
                    If b0 > 255 Then b0 = 255
                    If r0 < 0 Then r0 = 0
                    If g0 < 0 Then g0 = 0
                    If b0 < 0 Then b0 = 0


                    ' The clamped Double values are converted to integers by FromArgb's Integer
                    ' parameters.
                    col2 = Color.FromArgb(255, r0, g0, b0)
                    colorMap.Add(col1, col2)
                End If

            Next



        Next
        bm.Dispose()
        Return colorMap

    End Function

    ''' <summary>
    ''' Turns the slash-separated relative path into a full path under root.
    ''' </summary>
    Private Function GetMyPath(ByVal virPath) As Object
        ' root must end with a path separator.
        Return root & Replace(virPath, "/", IO.Path.DirectorySeparatorChar)
    End Function
    Private Sub DeleteDirectory(ByVal path As String)
        ' Children are removed depth-first before the parent is deleted.
        For Each subDirectory In IO.Directory.GetDirectories(path)
            DeleteDirectory(subDirectory)
        Next

        ' An IOException or access error on the first delete triggers one retry. A second failure
        ' propagates to the caller.
        Try
            IO.Directory.Delete(path, True)
        Catch ex As IO.IOException
            IO.Directory.Delete(path, True)
        Catch ex As UnauthorizedAccessException
            IO.Directory.Delete(path, True)
        End Try
    End Sub

End Class
