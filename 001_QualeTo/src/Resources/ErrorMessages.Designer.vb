Option Strict On
Option Explicit On


Namespace Resources
'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Web.Application.StronglyTypedResourceProxyBuilder", "11.0.0.0"), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Class ErrorMessages

    Private Shared resourceMan As Global.System.Resources.ResourceManager

    Private Shared resourceCulture As Global.System.Globalization.CultureInfo

    <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
    Friend Sub New()
        MyBase.New()
    End Sub

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources.ErrorMessages", Global.System.Reflection.Assembly.Load("App_GlobalResources"))
                resourceMan = temp
            End If
            Return resourceMan
        End Get
    End Property

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture property for all
    '''  resource lookups using this strongly typed resource class.
    '''</summary>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
        Get
            Return resourceCulture
        End Get
        Set(ByVal value As Global.System.Globalization.CultureInfo)
            resourceCulture = value
        End Set
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Member account is deactivated..
    '''</summary>
    Friend Shared ReadOnly Property A2000() As String
        Get
            Return ResourceManager.GetString("A2000", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The email address entered is already taken..
    '''</summary>
    Friend Shared ReadOnly Property A2008() As String
        Get
            Return ResourceManager.GetString("A2008", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The security answer for the forgot password action need to be at least 3 characters or digits..
    '''</summary>
    Friend Shared ReadOnly Property A2010() As String
        Get
            Return ResourceManager.GetString("A2010", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Please check your email to receive the new password..
    '''</summary>
    Friend Shared ReadOnly Property A2011() As String
        Get
            Return ResourceManager.GetString("A2011", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The security answer is not correct. Please try again..
    '''</summary>
    Friend Shared ReadOnly Property A2016() As String
        Get
            Return ResourceManager.GetString("A2016", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to update calendar information..
    '''</summary>
    Friend Shared ReadOnly Property D4401() As String
        Get
            Return ResourceManager.GetString("D4401", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to delete calendar information..
    '''</summary>
    Friend Shared ReadOnly Property D4402() As String
        Get
            Return ResourceManager.GetString("D4402", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Script - Unable to get information..
    '''</summary>
    Friend Shared ReadOnly Property D4403() As String
        Get
            Return ResourceManager.GetString("D4403", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Exam - Unable to get information..
    '''</summary>
    Friend Shared ReadOnly Property D4404() As String
        Get
            Return ResourceManager.GetString("D4404", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get the image..
    '''</summary>
    Friend Shared ReadOnly Property D4405() As String
        Get
            Return ResourceManager.GetString("D4405", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get calendar record..
    '''</summary>
    Friend Shared ReadOnly Property D4406() As String
        Get
            Return ResourceManager.GetString("D4406", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get exam venue information..
    '''</summary>
    Friend Shared ReadOnly Property D4407() As String
        Get
            Return ResourceManager.GetString("D4407", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get user exam information..
    '''</summary>
    Friend Shared ReadOnly Property D4409() As String
        Get
            Return ResourceManager.GetString("D4409", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get training calendar XML..
    '''</summary>
    Friend Shared ReadOnly Property D4412() As String
        Get
            Return ResourceManager.GetString("D4412", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to import training calendar..
    '''</summary>
    Friend Shared ReadOnly Property D4413() As String
        Get
            Return ResourceManager.GetString("D4413", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to save/update training calendar XML..
    '''</summary>
    Friend Shared ReadOnly Property D4414() As String
        Get
            Return ResourceManager.GetString("D4414", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to delete training calendar XML..
    '''</summary>
    Friend Shared ReadOnly Property D4415() As String
        Get
            Return ResourceManager.GetString("D4415", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Student count in not successful..
    '''</summary>
    Friend Shared ReadOnly Property D4419() As String
        Get
            Return ResourceManager.GetString("D4419", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The training calendar ID is not the same..
    '''</summary>
    Friend Shared ReadOnly Property D4421() As String
        Get
            Return ResourceManager.GetString("D4421", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get calendar information..
    '''</summary>
    Friend Shared ReadOnly Property D4422() As String
        Get
            Return ResourceManager.GetString("D4422", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Invalid training calendar id..
    '''</summary>
    Friend Shared ReadOnly Property D4423() As String
        Get
            Return ResourceManager.GetString("D4423", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Those dates is already in use..
    '''</summary>
    Friend Shared ReadOnly Property D4425() As String
        Get
            Return ResourceManager.GetString("D4425", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to &quot;Not implemented yet. Please contact us..
    '''</summary>
    Friend Shared ReadOnly Property D4430() As String
        Get
            Return ResourceManager.GetString("D4430", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Cannot update Login&apos;s email address because user use the email for login..
    '''</summary>
    Friend Shared ReadOnly Property D4431() As String
        Get
            Return ResourceManager.GetString("D4431", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get exploration exam information..
    '''</summary>
    Friend Shared ReadOnly Property D4433() As String
        Get
            Return ResourceManager.GetString("D4433", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to update exploration exam information..
    '''</summary>
    Friend Shared ReadOnly Property D4434() As String
        Get
            Return ResourceManager.GetString("D4434", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Course file is missing..
    '''</summary>
    Friend Shared ReadOnly Property D4435() As String
        Get
            Return ResourceManager.GetString("D4435", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Upload failed..
    '''</summary>
    Friend Shared ReadOnly Property D4436() As String
        Get
            Return ResourceManager.GetString("D4436", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to File type is required..
    '''</summary>
    Friend Shared ReadOnly Property D4437() As String
        Get
            Return ResourceManager.GetString("D4437", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to This file type already existed..
    '''</summary>
    Friend Shared ReadOnly Property D4438() As String
        Get
            Return ResourceManager.GetString("D4438", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The file name need to be the same as existing one..
    '''</summary>
    Friend Shared ReadOnly Property D4439() As String
        Get
            Return ResourceManager.GetString("D4439", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get NASRA trained counts..
    '''</summary>
    Friend Shared ReadOnly Property D4440() As String
        Get
            Return ResourceManager.GetString("D4440", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to  Unable to get venue exams.
    '''</summary>
    Friend Shared ReadOnly Property D4441() As String
        Get
            Return ResourceManager.GetString("D4441", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The training ID is not the same..
    '''</summary>
    Friend Shared ReadOnly Property D4442() As String
        Get
            Return ResourceManager.GetString("D4442", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Invalid training ID..
    '''</summary>
    Friend Shared ReadOnly Property D4443() As String
        Get
            Return ResourceManager.GetString("D4443", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get exploration training information..
    '''</summary>
    Friend Shared ReadOnly Property D4444() As String
        Get
            Return ResourceManager.GetString("D4444", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Exam Document is not created yet for now. Contact SMS please..
    '''</summary>
    Friend Shared ReadOnly Property D4450() As String
        Get
            Return ResourceManager.GetString("D4450", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Student is not awaiting an exam..
    '''</summary>
    Friend Shared ReadOnly Property D4451() As String
        Get
            Return ResourceManager.GetString("D4451", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to update student exam status..
    '''</summary>
    Friend Shared ReadOnly Property D4452() As String
        Get
            Return ResourceManager.GetString("D4452", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The amount format is invalid..
    '''</summary>
    Friend Shared ReadOnly Property D4453() As String
        Get
            Return ResourceManager.GetString("D4453", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Paid date is required..
    '''</summary>
    Friend Shared ReadOnly Property D4454() As String
        Get
            Return ResourceManager.GetString("D4454", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Invalid parameters..
    '''</summary>
    Friend Shared ReadOnly Property D4455() As String
        Get
            Return ResourceManager.GetString("D4455", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get report..
    '''</summary>
    Friend Shared ReadOnly Property D4456() As String
        Get
            Return ResourceManager.GetString("D4456", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to update exam records..
    '''</summary>
    Friend Shared ReadOnly Property D4457() As String
        Get
            Return ResourceManager.GetString("D4457", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Please select the item!.
    '''</summary>
    Friend Shared ReadOnly Property D4458() As String
        Get
            Return ResourceManager.GetString("D4458", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to update comment..
    '''</summary>
    Friend Shared ReadOnly Property D4459() As String
        Get
            Return ResourceManager.GetString("D4459", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to add comment..
    '''</summary>
    Friend Shared ReadOnly Property D4460() As String
        Get
            Return ResourceManager.GetString("D4460", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to delete comment..
    '''</summary>
    Friend Shared ReadOnly Property D4461() As String
        Get
            Return ResourceManager.GetString("D4461", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The selected students are not awaiting an exam..
    '''</summary>
    Friend Shared ReadOnly Property D4462() As String
        Get
            Return ResourceManager.GetString("D4462", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to update reaccredi details..
    '''</summary>
    Friend Shared ReadOnly Property D4463() As String
        Get
            Return ResourceManager.GetString("D4463", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to This email address already exists. Please use the other email address..
    '''</summary>
    Friend Shared ReadOnly Property D4464() As String
        Get
            Return ResourceManager.GetString("D4464", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get user&apos;s training information..
    '''</summary>
    Friend Shared ReadOnly Property D4466() As String
        Get
            Return ResourceManager.GetString("D4466", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get user&apos;s exam information..
    '''</summary>
    Friend Shared ReadOnly Property D4467() As String
        Get
            Return ResourceManager.GetString("D4467", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to update training tasks..
    '''</summary>
    Friend Shared ReadOnly Property D4475() As String
        Get
            Return ResourceManager.GetString("D4475", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to get exploration detail information..
    '''</summary>
    Friend Shared ReadOnly Property D4482() As String
        Get
            Return ResourceManager.GetString("D4482", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to You&apos;re trying to access exploration/training which you don&apos;t have authority..
    '''</summary>
    Friend Shared ReadOnly Property D4490() As String
        Get
            Return ResourceManager.GetString("D4490", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to enter training score..
    '''</summary>
    Friend Shared ReadOnly Property D4491() As String
        Get
            Return ResourceManager.GetString("D4491", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Please select student(s)..
    '''</summary>
    Friend Shared ReadOnly Property D4492() As String
        Get
            Return ResourceManager.GetString("D4492", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to An error occurred during process..
    '''</summary>
    Friend Shared ReadOnly Property D4493() As String
        Get
            Return ResourceManager.GetString("D4493", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to New Group Leader ID is required..
    '''</summary>
    Friend Shared ReadOnly Property D4494() As String
        Get
            Return ResourceManager.GetString("D4494", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Student already having a group leader..
    '''</summary>
    Friend Shared ReadOnly Property D4495() As String
        Get
            Return ResourceManager.GetString("D4495", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to update group..
    '''</summary>
    Friend Shared ReadOnly Property D4496() As String
        Get
            Return ResourceManager.GetString("D4496", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to reorder members..
    '''</summary>
    Friend Shared ReadOnly Property D4497() As String
        Get
            Return ResourceManager.GetString("D4497", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Please assign venue before creating group..
    '''</summary>
    Friend Shared ReadOnly Property D4498() As String
        Get
            Return ResourceManager.GetString("D4498", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Please assess at least one student per group..
    '''</summary>
    Friend Shared ReadOnly Property D4499() As String
        Get
            Return ResourceManager.GetString("D4499", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Invalid parameters..
    '''</summary>
    Friend Shared ReadOnly Property F7000() As String
        Get
            Return ResourceManager.GetString("F7000", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The token does not belong to this account..
    '''</summary>
    Friend Shared ReadOnly Property F7001() As String
        Get
            Return ResourceManager.GetString("F7001", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Invalid parameters..
    '''</summary>
    Friend Shared ReadOnly Property F7002() As String
        Get
            Return ResourceManager.GetString("F7002", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Invalid parameters..
    '''</summary>
    Friend Shared ReadOnly Property F7003() As String
        Get
            Return ResourceManager.GetString("F7003", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Invalid parameters..
    '''</summary>
    Friend Shared ReadOnly Property F7004() As String
        Get
            Return ResourceManager.GetString("F7004", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Invalid parameters..
    '''</summary>
    Friend Shared ReadOnly Property F7005() As String
        Get
            Return ResourceManager.GetString("F7005", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Invalid parameters..
    '''</summary>
    Friend Shared ReadOnly Property F7006() As String
        Get
            Return ResourceManager.GetString("F7006", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Error on delete item..
    '''</summary>
    Friend Shared ReadOnly Property F7007() As String
        Get
            Return ResourceManager.GetString("F7007", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Action is not allowed..
    '''</summary>
    Friend Shared ReadOnly Property F7008() As String
        Get
            Return ResourceManager.GetString("F7008", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Email is restricted by data pulpits setting (to avoid spam for our uses).
    '''</summary>
    Friend Shared ReadOnly Property F7009() As String
        Get
            Return ResourceManager.GetString("F7009", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to This file is already saved in this task..
    '''</summary>
    Friend Shared ReadOnly Property F7010() As String
        Get
            Return ResourceManager.GetString("F7010", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The user doesn&apos;t have permission to see the file..
    '''</summary>
    Friend Shared ReadOnly Property F9001() As String
        Get
            Return ResourceManager.GetString("F9001", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The Course summaries per page per year file has not been created yet. Please refer to the course summaries per page per year instruction and step through the &quot;Choose Feedback Pages&quot; and &quot;Choose Feedback Questions&quot; process to create that file..
    '''</summary>
    Friend Shared ReadOnly Property F9010() As String
        Get
            Return ResourceManager.GetString("F9010", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The Course summaries mountain file has not been created yet. Please refer to the course summaries per page per year instruction and step through the &quot;Choose Feedback Pages&quot; and &quot;Choose Feedback Questions&quot; process to create that file..
    '''</summary>
    Friend Shared ReadOnly Property F9011() As String
        Get
            Return ResourceManager.GetString("F9011", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The Re-accredit training records csv file is empty. Please load the latest nasra file from Salt Tracker..
    '''</summary>
    Friend Shared ReadOnly Property F9012() As String
        Get
            Return ResourceManager.GetString("F9012", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The Audit Figures by Participant file has not been created yet. Please refer to the Audit Figures by participant instruction and step through the &quot;Choose Feedback Pages&quot; and &quot;Choose Feedback Questions&quot; process to create that file..
    '''</summary>
    Friend Shared ReadOnly Property F9013() As String
        Get
            Return ResourceManager.GetString("F9013", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Not a valid email. Double check that you have entered the email field in the date range option..
    '''</summary>
    Friend Shared ReadOnly Property F9014() As String
        Get
            Return ResourceManager.GetString("F9014", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to  Either &quot;From&quot;, &quot;To&quot; or both dates provided are not valid date. Please double check that these fields are dates..
    '''</summary>
    Friend Shared ReadOnly Property F9015() As String
        Get
            Return ResourceManager.GetString("F9015", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The required &quot;From&quot; and &quot;To&quot; date fields have not provided. Please make sure these fields exists in the csv file..
    '''</summary>
    Friend Shared ReadOnly Property F9016() As String
        Get
            Return ResourceManager.GetString("F9016", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The Audit Figures by City file has not been created yet. Please refer to the Audit Figures by participant instruction and step through the &quot;Choose Feedback Pages&quot; and &quot;Choose Feedback Questions&quot; process to create that file..
    '''</summary>
    Friend Shared ReadOnly Property F9017() As String
        Get
            Return ResourceManager.GetString("F9017", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Problem found in Step:&quot;Get Venue Counts&quot;.
    '''</summary>
    Friend Shared ReadOnly Property F9018() As String
        Get
            Return ResourceManager.GetString("F9018", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetTotalStudentCount&quot; empty results returned..
    '''</summary>
    Friend Shared ReadOnly Property F9019() As String
        Get
            Return ResourceManager.GetString("F9019", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetStudentResponseRate&quot; empty results returned. .
    '''</summary>
    Friend Shared ReadOnly Property F9020() As String
        Get
            Return ResourceManager.GetString("F9020", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to  Step &quot;GetStudentResponseRate&quot; Record set errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9021() As String
        Get
            Return ResourceManager.GetString("F9021", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetTodaysDateString&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9022() As String
        Get
            Return ResourceManager.GetString("F9022", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetStudentCountByCourseName&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9023() As String
        Get
            Return ResourceManager.GetString("F9023", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetCancellationCount&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9024() As String
        Get
            Return ResourceManager.GetString("F9024", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetExplorationCount&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9025() As String
        Get
            Return ResourceManager.GetString("F9025", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetNoEmailExplorationCount&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9026() As String
        Get
            Return ResourceManager.GetString("F9026", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetNoEmailCancellationCount&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9027() As String
        Get
            Return ResourceManager.GetString("F9027", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetParticipantCountPerCity&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9028() As String
        Get
            Return ResourceManager.GetString("F9028", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetCancellationPerCity&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9029() As String
        Get
            Return ResourceManager.GetString("F9029", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetTotalAttendingParticipantsCount&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9030() As String
        Get
            Return ResourceManager.GetString("F9030", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;ProcessGetTrainingCost&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9031() As String
        Get
            Return ResourceManager.GetString("F9031", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;ProcessGetExplorationCost&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9032() As String
        Get
            Return ResourceManager.GetString("F9032", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;discount amount.&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9033() As String
        Get
            Return ResourceManager.GetString("F9033", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Step &quot;GetTotalEarnt&quot; errors. .
    '''</summary>
    Friend Shared ReadOnly Property F9034() As String
        Get
            Return ResourceManager.GetString("F9034", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The Course summaries mountain file has not been created yet. Please refer to the course summaries per page per course instruction and step through the &quot;Choose Feedback Pages&quot; and &quot;Choose Feedback Questions&quot; process to create that file..
    '''</summary>
    Friend Shared ReadOnly Property F9037() As String
        Get
            Return ResourceManager.GetString("F9037", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to To use this data, all students must have logged in as part of the Always Of Practice Settings and manually answered the respective Branch Feedback – Questions Three, Four, Five and Six. The system hasn’t picked up a student that has available information..
    '''</summary>
    Friend Shared ReadOnly Property F9050() As String
        Get
            Return ResourceManager.GetString("F9050", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Exam record expired..
    '''</summary>
    Friend Shared ReadOnly Property S5000() As String
        Get
            Return ResourceManager.GetString("S5000", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to  Please select more available exam time..
    '''</summary>
    Friend Shared ReadOnly Property S5010() As String
        Get
            Return ResourceManager.GetString("S5010", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to  1. Exam time need to be select equal or before displayed total exam time. 
    '''2. If not enough time to answer extra questions, please only choose the fired onset.
    '''</summary>
    Friend Shared ReadOnly Property S5011() As String
        Get
            Return ResourceManager.GetString("S5011", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to  1. Exam time need to be select equal or before  displayed total exam time. 
    '''2. If want to answer extra questions, the selected time must fired within the tolerance time range.
    '''</summary>
    Friend Shared ReadOnly Property S5012() As String
        Get
            Return ResourceManager.GetString("S5012", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to generate PDF file..
    '''</summary>
    Friend Shared ReadOnly Property S5085() As String
        Get
            Return ResourceManager.GetString("S5085", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to generate Document..
    '''</summary>
    Friend Shared ReadOnly Property S5086() As String
        Get
            Return ResourceManager.GetString("S5086", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to generate PDF file..
    '''</summary>
    Friend Shared ReadOnly Property S5087() As String
        Get
            Return ResourceManager.GetString("S5087", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to remove file..
    '''</summary>
    Friend Shared ReadOnly Property S5088() As String
        Get
            Return ResourceManager.GetString("S5088", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Email title is required..
    '''</summary>
    Friend Shared ReadOnly Property S5099() As String
        Get
            Return ResourceManager.GetString("S5099", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to  Invalid request parameters..
    '''</summary>
    Friend Shared ReadOnly Property S9990() As String
        Get
            Return ResourceManager.GetString("S9990", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to  Missing required parameters..
    '''</summary>
    Friend Shared ReadOnly Property S9991() As String
        Get
            Return ResourceManager.GetString("S9991", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Request not allowed..
    '''</summary>
    Friend Shared ReadOnly Property S9992() As String
        Get
            Return ResourceManager.GetString("S9992", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to  Request not allowed. Authentication required..
    '''</summary>
    Friend Shared ReadOnly Property S9993() As String
        Get
            Return ResourceManager.GetString("S9993", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unexpected error occurs..
    '''</summary>
    Friend Shared ReadOnly Property S9995() As String
        Get
            Return ResourceManager.GetString("S9995", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Variation is required..
    '''</summary>
    Friend Shared ReadOnly Property V6000() As String
        Get
            Return ResourceManager.GetString("V6000", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Start date is required..
    '''</summary>
    Friend Shared ReadOnly Property V6001() As String
        Get
            Return ResourceManager.GetString("V6001", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The date format is invalid..
    '''</summary>
    Friend Shared ReadOnly Property V6002() As String
        Get
            Return ResourceManager.GetString("V6002", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Completion time is required..
    '''</summary>
    Friend Shared ReadOnly Property V6003() As String
        Get
            Return ResourceManager.GetString("V6003", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The time format is invalid..
    '''</summary>
    Friend Shared ReadOnly Property V6004() As String
        Get
            Return ResourceManager.GetString("V6004", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The fee is required..
    '''</summary>
    Friend Shared ReadOnly Property V6010() As String
        Get
            Return ResourceManager.GetString("V6010", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The fee format is invalid..
    '''</summary>
    Friend Shared ReadOnly Property V6011() As String
        Get
            Return ResourceManager.GetString("V6011", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Training calendar is not existed..
    '''</summary>
    Friend Shared ReadOnly Property V6012() As String
        Get
            Return ResourceManager.GetString("V6012", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The training calendar ID is not the same..
    '''</summary>
    Friend Shared ReadOnly Property V6013() As String
        Get
            Return ResourceManager.GetString("V6013", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Training calendar ID is required..
    '''</summary>
    Friend Shared ReadOnly Property V6014() As String
        Get
            Return ResourceManager.GetString("V6014", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Base fee type is required..
    '''</summary>
    Friend Shared ReadOnly Property V6015() As String
        Get
            Return ResourceManager.GetString("V6015", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to At least one day is required..
    '''</summary>
    Friend Shared ReadOnly Property V6016() As String
        Get
            Return ResourceManager.GetString("V6016", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Venue information is required..
    '''</summary>
    Friend Shared ReadOnly Property V6017() As String
        Get
            Return ResourceManager.GetString("V6017", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Country information is required..
    '''</summary>
    Friend Shared ReadOnly Property V6018() As String
        Get
            Return ResourceManager.GetString("V6018", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Full name is required..
    '''</summary>
    Friend Shared ReadOnly Property V6021() As String
        Get
            Return ResourceManager.GetString("V6021", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Email is required..
    '''</summary>
    Friend Shared ReadOnly Property V6022() As String
        Get
            Return ResourceManager.GetString("V6022", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Phone number is required..
    '''</summary>
    Friend Shared ReadOnly Property V6023() As String
        Get
            Return ResourceManager.GetString("V6023", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unique name is required..
    '''</summary>
    Friend Shared ReadOnly Property V6033() As String
        Get
            Return ResourceManager.GetString("V6033", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Username is required..
    '''</summary>
    Friend Shared ReadOnly Property V6034() As String
        Get
            Return ResourceManager.GetString("V6034", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Password is required..
    '''</summary>
    Friend Shared ReadOnly Property V6035() As String
        Get
            Return ResourceManager.GetString("V6035", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Course Code is required..
    '''</summary>
    Friend Shared ReadOnly Property V6040() As String
        Get
            Return ResourceManager.GetString("V6040", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Finacial year start date is required..
    '''</summary>
    Friend Shared ReadOnly Property V6041() As String
        Get
            Return ResourceManager.GetString("V6041", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Training calendar ID is required..
    '''</summary>
    Friend Shared ReadOnly Property V6042() As String
        Get
            Return ResourceManager.GetString("V6042", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Training XML file is required..
    '''</summary>
    Friend Shared ReadOnly Property V6043() As String
        Get
            Return ResourceManager.GetString("V6043", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Training calendar ID is not set yet..
    '''</summary>
    Friend Shared ReadOnly Property V6044() As String
        Get
            Return ResourceManager.GetString("V6044", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Exam calendar is not exists..
    '''</summary>
    Friend Shared ReadOnly Property V6045() As String
        Get
            Return ResourceManager.GetString("V6045", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Exam calendar ID is required..
    '''</summary>
    Friend Shared ReadOnly Property V6046() As String
        Get
            Return ResourceManager.GetString("V6046", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Exam venue ID is required..
    '''</summary>
    Friend Shared ReadOnly Property V6047() As String
        Get
            Return ResourceManager.GetString("V6047", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Exam venue is not exists..
    '''</summary>
    Friend Shared ReadOnly Property V6048() As String
        Get
            Return ResourceManager.GetString("V6048", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Exam Venue ID is not the same..
    '''</summary>
    Friend Shared ReadOnly Property V6049() As String
        Get
            Return ResourceManager.GetString("V6049", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The end date format is invalid..
    '''</summary>
    Friend Shared ReadOnly Property V6051() As String
        Get
            Return ResourceManager.GetString("V6051", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The date convert format is invalid..
    '''</summary>
    Friend Shared ReadOnly Property V6052() As String
        Get
            Return ResourceManager.GetString("V6052", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The fee type is required..
    '''</summary>
    Friend Shared ReadOnly Property V6053() As String
        Get
            Return ResourceManager.GetString("V6053", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Base fee is required..
    '''</summary>
    Friend Shared ReadOnly Property V6058() As String
        Get
            Return ResourceManager.GetString("V6058", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to First name is required..
    '''</summary>
    Friend Shared ReadOnly Property V6059() As String
        Get
            Return ResourceManager.GetString("V6059", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Last name is required..
    '''</summary>
    Friend Shared ReadOnly Property V6060() As String
        Get
            Return ResourceManager.GetString("V6060", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Address is required..
    '''</summary>
    Friend Shared ReadOnly Property V6061() As String
        Get
            Return ResourceManager.GetString("V6061", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Suburb is required..
    '''</summary>
    Friend Shared ReadOnly Property V6062() As String
        Get
            Return ResourceManager.GetString("V6062", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to State is required..
    '''</summary>
    Friend Shared ReadOnly Property V6063() As String
        Get
            Return ResourceManager.GetString("V6063", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Postcode is required..
    '''</summary>
    Friend Shared ReadOnly Property V6064() As String
        Get
            Return ResourceManager.GetString("V6064", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The postcode is invalid..
    '''</summary>
    Friend Shared ReadOnly Property V6065() As String
        Get
            Return ResourceManager.GetString("V6065", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to You’ve been registered as a member before..
    '''</summary>
    Friend Shared ReadOnly Property V6066() As String
        Get
            Return ResourceManager.GetString("V6066", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Vehicle information is required..
    '''</summary>
    Friend Shared ReadOnly Property V6067() As String
        Get
            Return ResourceManager.GetString("V6067", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Training mode information is required..
    '''</summary>
    Friend Shared ReadOnly Property V6068() As String
        Get
            Return ResourceManager.GetString("V6068", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The email address is invalid..
    '''</summary>
    Friend Shared ReadOnly Property V6069() As String
        Get
            Return ResourceManager.GetString("V6069", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Training calendar is not exists..
    '''</summary>
    Friend Shared ReadOnly Property V6070() As String
        Get
            Return ResourceManager.GetString("V6070", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Training calendar plan ID is required..
    '''</summary>
    Friend Shared ReadOnly Property V6071() As String
        Get
            Return ResourceManager.GetString("V6071", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Training calendar plan is not exists..
    '''</summary>
    Friend Shared ReadOnly Property V6072() As String
        Get
            Return ResourceManager.GetString("V6072", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Training calendar plan ID is not the same..
    '''</summary>
    Friend Shared ReadOnly Property V6073() As String
        Get
            Return ResourceManager.GetString("V6073", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Invalid parameters!.
    '''</summary>
    Friend Shared ReadOnly Property V6074() As String
        Get
            Return ResourceManager.GetString("V6074", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Group leader is required..
    '''</summary>
    Friend Shared ReadOnly Property V6075() As String
        Get
            Return ResourceManager.GetString("V6075", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Mobile phone is required..
    '''</summary>
    Friend Shared ReadOnly Property V6076() As String
        Get
            Return ResourceManager.GetString("V6076", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to City is required..
    '''</summary>
    Friend Shared ReadOnly Property V6077() As String
        Get
            Return ResourceManager.GetString("V6077", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Address 1 is required..
    '''</summary>
    Friend Shared ReadOnly Property V6078() As String
        Get
            Return ResourceManager.GetString("V6078", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Email address is required..
    '''</summary>
    Friend Shared ReadOnly Property V6079() As String
        Get
            Return ResourceManager.GetString("V6079", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Home phone is required..
    '''</summary>
    Friend Shared ReadOnly Property V6080() As String
        Get
            Return ResourceManager.GetString("V6080", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Student is not exists..
    '''</summary>
    Friend Shared ReadOnly Property V6081() As String
        Get
            Return ResourceManager.GetString("V6081", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Group name is required..
    '''</summary>
    Friend Shared ReadOnly Property V6082() As String
        Get
            Return ResourceManager.GetString("V6082", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Temporary reference number is required..
    '''</summary>
    Friend Shared ReadOnly Property V6083() As String
        Get
            Return ResourceManager.GetString("V6083", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Group names are required..
    '''</summary>
    Friend Shared ReadOnly Property V6084() As String
        Get
            Return ResourceManager.GetString("V6084", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Group already has a leader..
    '''</summary>
    Friend Shared ReadOnly Property V6085() As String
        Get
            Return ResourceManager.GetString("V6085", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Booking is already exists (ID ${existsId})! Do you need to navigate to that booking?.
    '''</summary>
    Friend Shared ReadOnly Property V6086() As String
        Get
            Return ResourceManager.GetString("V6086", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to At least one member is required..
    '''</summary>
    Friend Shared ReadOnly Property V6091() As String
        Get
            Return ResourceManager.GetString("V6091", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to At least one member is main member..
    '''</summary>
    Friend Shared ReadOnly Property V6092() As String
        Get
            Return ResourceManager.GetString("V6092", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to First name is required..
    '''</summary>
    Friend Shared ReadOnly Property V6100() As String
        Get
            Return ResourceManager.GetString("V6100", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Family name is required..
    '''</summary>
    Friend Shared ReadOnly Property V6101() As String
        Get
            Return ResourceManager.GetString("V6101", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Date of birth is required..
    '''</summary>
    Friend Shared ReadOnly Property V6102() As String
        Get
            Return ResourceManager.GetString("V6102", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Gender is required..
    '''</summary>
    Friend Shared ReadOnly Property V6103() As String
        Get
            Return ResourceManager.GetString("V6103", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Title is required..
    '''</summary>
    Friend Shared ReadOnly Property V6104() As String
        Get
            Return ResourceManager.GetString("V6104", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to That user already exists..
    '''</summary>
    Friend Shared ReadOnly Property V6105() As String
        Get
            Return ResourceManager.GetString("V6105", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Password format is wrong..
    '''</summary>
    Friend Shared ReadOnly Property V6106() As String
        Get
            Return ResourceManager.GetString("V6106", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The passwords do not match..
    '''</summary>
    Friend Shared ReadOnly Property V6107() As String
        Get
            Return ResourceManager.GetString("V6107", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Unable to create exploration record..
    '''</summary>
    Friend Shared ReadOnly Property V6108() As String
        Get
            Return ResourceManager.GetString("V6108", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to  Please pick a training day..
    '''</summary>
    Friend Shared ReadOnly Property V6109() As String
        Get
            Return ResourceManager.GetString("V6109", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to  Email already registered..
    '''</summary>
    Friend Shared ReadOnly Property V6110() As String
        Get
            Return ResourceManager.GetString("V6110", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to This email is already existed..
    '''</summary>
    Friend Shared ReadOnly Property V6111() As String
        Get
            Return ResourceManager.GetString("V6111", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The password needs to be numbers or digits and at least 10 characters..
    '''</summary>
    Friend Shared ReadOnly Property V6112() As String
        Get
            Return ResourceManager.GetString("V6112", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Security answer is required..
    '''</summary>
    Friend Shared ReadOnly Property V6113() As String
        Get
            Return ResourceManager.GetString("V6113", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Security answer need to be at least 3 characters or digits..
    '''</summary>
    Friend Shared ReadOnly Property V6114() As String
        Get
            Return ResourceManager.GetString("V6114", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Please verify your information..
    '''</summary>
    Friend Shared ReadOnly Property V6115() As String
        Get
            Return ResourceManager.GetString("V6115", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Date of birth is invalid..
    '''</summary>
    Friend Shared ReadOnly Property V6116() As String
        Get
            Return ResourceManager.GetString("V6116", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Member with that name and date of birth is already registered..
    '''</summary>
    Friend Shared ReadOnly Property V6117() As String
        Get
            Return ResourceManager.GetString("V6117", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The passwords do not match..
    '''</summary>
    Friend Shared ReadOnly Property V6118() As String
        Get
            Return ResourceManager.GetString("V6118", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Member record not found..
    '''</summary>
    Friend Shared ReadOnly Property V6119() As String
        Get
            Return ResourceManager.GetString("V6119", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to No member record found..
    '''</summary>
    Friend Shared ReadOnly Property V6120() As String
        Get
            Return ResourceManager.GetString("V6120", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Incorrect username or password..
    '''</summary>
    Friend Shared ReadOnly Property V6121() As String
        Get
            Return ResourceManager.GetString("V6121", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Enrolment form is not completed yet..
    '''</summary>
    Friend Shared ReadOnly Property V6122() As String
        Get
            Return ResourceManager.GetString("V6122", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Vehicle information is invalid. Please confirm with admin for more instructions..
    '''</summary>
    Friend Shared ReadOnly Property V6123() As String
        Get
            Return ResourceManager.GetString("V6123", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Your account is locked..
    '''</summary>
    Friend Shared ReadOnly Property V6124() As String
        Get
            Return ResourceManager.GetString("V6124", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Your account is locked for 30 minutes due to 5 failed attempts to login with a wrong password..
    '''</summary>
    Friend Shared ReadOnly Property V6125() As String
        Get
            Return ResourceManager.GetString("V6125", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to User not found..
    '''</summary>
    Friend Shared ReadOnly Property V6126() As String
        Get
            Return ResourceManager.GetString("V6126", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The email in use, please change email address and register again..
    '''</summary>
    Friend Shared ReadOnly Property V6127() As String
        Get
            Return ResourceManager.GetString("V6127", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to User is inactive for booking..
    '''</summary>
    Friend Shared ReadOnly Property V6128() As String
        Get
            Return ResourceManager.GetString("V6128", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The email is registered, cannot proceed with this step..
    '''</summary>
    Friend Shared ReadOnly Property V6129() As String
        Get
            Return ResourceManager.GetString("V6129", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The email address&apos;s format is invalid. Please check it and change to another one..
    '''</summary>
    Friend Shared ReadOnly Property V6130() As String
        Get
            Return ResourceManager.GetString("V6130", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Protected member can not be changed..
    '''</summary>
    Friend Shared ReadOnly Property V6131() As String
        Get
            Return ResourceManager.GetString("V6131", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Exploration/Training status value is required..
    '''</summary>
    Friend Shared ReadOnly Property V6132() As String
        Get
            Return ResourceManager.GetString("V6132", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Missing exploration/training ids..
    '''</summary>
    Friend Shared ReadOnly Property V6133() As String
        Get
            Return ResourceManager.GetString("V6133", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Day is required..
    '''</summary>
    Friend Shared ReadOnly Property V6134() As String
        Get
            Return ResourceManager.GetString("V6134", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Month is required..
    '''</summary>
    Friend Shared ReadOnly Property V6135() As String
        Get
            Return ResourceManager.GetString("V6135", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Please enter your current password..
    '''</summary>
    Friend Shared ReadOnly Property V6140() As String
        Get
            Return ResourceManager.GetString("V6140", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Provided password is incorrect..
    '''</summary>
    Friend Shared ReadOnly Property V6141() As String
        Get
            Return ResourceManager.GetString("V6141", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Password needs to be at least 10 numbers or digits..
    '''</summary>
    Friend Shared ReadOnly Property V6142() As String
        Get
            Return ResourceManager.GetString("V6142", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Exam record already exists..
    '''</summary>
    Friend Shared ReadOnly Property V6150() As String
        Get
            Return ResourceManager.GetString("V6150", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Schedule date is required..
    '''</summary>
    Friend Shared ReadOnly Property V6151() As String
        Get
            Return ResourceManager.GetString("V6151", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Schedule time is required..
    '''</summary>
    Friend Shared ReadOnly Property V6152() As String
        Get
            Return ResourceManager.GetString("V6152", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Student id(s) is required..
    '''</summary>
    Friend Shared ReadOnly Property V6153() As String
        Get
            Return ResourceManager.GetString("V6153", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to Location has not been specified..
    '''</summary>
    Friend Shared ReadOnly Property V6160() As String
        Get
            Return ResourceManager.GetString("V6160", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The location you&apos;re trying to save already exists..
    '''</summary>
    Friend Shared ReadOnly Property V6165() As String
        Get
            Return ResourceManager.GetString("V6165", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The selected files are already setup for this exam..
    '''</summary>
    Friend Shared ReadOnly Property V6170() As String
        Get
            Return ResourceManager.GetString("V6170", resourceCulture)
        End Get
    End Property

    '''<summary>
    '''  Looks up a localized string similar to The exam has not been setup yet. Please contact SMS and get the files setup..
    '''</summary>
    Friend Shared ReadOnly Property V6171() As String
        Get
            Return ResourceManager.GetString("V6171", resourceCulture)
        End Get
    End Property
End Class
End Namespace
