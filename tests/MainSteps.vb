Imports System.Reflection

''' <summary>
''' Does what Main does after its OS check, with the program's own classes in Main's order. Main
''' itself stops at that check on this host. Its confirmation prompts are left out, as in a
''' component run, and so are the branches of the 7-series path for a missing .NET installer and
''' for no network.
''' </summary>
Friend Module MainSteps

    Private ReadOnly mainModule As Type = GetType(ClsUpGrade).Assembly.GetType("iteranInstallHelperVB.Main")
    Private Const PRIVATE_STATIC As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static

    Public Class Run
        ''' <summary>What iTERANSituation gave, or -1 when the run did not ask it.</summary>
        Public Situation As Integer = -1
        ''' <summary>What runInstall returned, or 99 and 0 as Main reports ErrorFlag.</summary>
        Public Code As Integer
        ''' <summary>The text of each message box the run showed.</summary>
        Public Messages As List(Of String)
    End Class

    Public Function FormOf(ByVal dialog As ProgressDialog) As frmMain
        Return CType(GetType(ProgressDialog).GetField("form", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), frmMain)
    End Function

    Private Sub CallMain(ByVal name As String)
        Try
            mainModule.GetMethod(name, PRIVATE_STATIC).Invoke(Nothing, Nothing)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>Main's New ProgressDialog, ShowProgress and SetProgressForm.</summary>
    Public Function OpenDialog() As ProgressDialog
        Dim dialog As New ProgressDialog
        dialog.ShowProgress()
        mainModule.GetField("frmPrg", PRIVATE_STATIC).SetValue(Nothing, dialog)
        CallMain("SetProgressForm")
        Return dialog
    End Function

    ''' <summary>RunAfterOSCheck with a Person who answers what the run shows, with the folder entries given.</summary>
    Public Function RunAnswered(ByVal media As String, ParamArray folderEntries() As String) As Run
        Using person As New Person(folderEntries)
            Dim result As Run = RunAfterOSCheck(media)
            result.Messages = person.Messages.ToList()
            Return result
        End Using
    End Function

    ''' <summary>RunAnswered for a run that must end with code 0 and show nothing. Gives what iTERANSituation gave.</summary>
    Public Function RunCleanly(ByVal media As String, ParamArray folderEntries() As String) As Integer
        Dim result As Run = RunAnswered(media, folderEntries)
        Assert.Equal(0, result.Code)
        Assert.Empty(result.Messages)
        Return result.Situation
    End Function

    Private Function RunAfterOSCheck(ByVal media As String) As Run
        Common.AppPath = media
        Common.DirSep = CStr(Path.DirectorySeparatorChar)
        Common.OSID = 10
        Common.jobCounter = 0
        Common._JOB_COUNT = 0
        Common.ErrorFlag = False

        Dim result As New Run
        Dim ugWork As New ClsUpGrade
        ugWork.initUpGrade()
        ugWork.getStatusInfo()
        Dim dialog As ProgressDialog = Nothing
        If 0 < Common.statusID AndAlso Common.statusID <= 15 Then
            Common.installMode = 1
            dialog = OpenDialog()
            CallMain("SetStatusProgress")
            If New ClsMain(dialog, ugWork).UpGradeMain() = False Then Common.ErrorFlag = True
        ElseIf Common.statusID > 15 Then
            Common.installMode = 1
            ugWork.DeleteStatusFile()
        Else
            result.Situation = New ClsConfirm().iTERANSituation(ugWork)
            If result.Situation = 9 Then
                result.Code = 1
                Return result
            ElseIf result.Situation = 8 Then
                Common.statusID = 15
                Common.installMode = 1
                dialog = OpenDialog()
                Dim insClass As New ClsInstall(ugWork)
                dialog.ImageNow = Common.jobCounter - 1
                If New ClsConfirm().checkFrameWork4Reg(ugWork) = False AndAlso insClass.Framework4Install() = False Then
                    Common.ErrorFlag = True
                    result.Code = 99
                    Return result
                End If
                dialog.ImageOK = Common.jobCounter - 1
                CallMain("SetStatusProgress")
                If New ClsMain(dialog, ugWork).UpGradeMain() = False Then Common.ErrorFlag = True
                If insClass.JX_Cert_Import() = False Then Common.ErrorFlag = True
            Else
                Common.installMode = If(result.Situation = 1, 0, 1)
                dialog = OpenDialog()
                result.Code = New InstallFrm(dialog, ugWork).runInstall()
                If result.Code > 0 Then Common.ErrorFlag = True
                dialog.Close()
                Return result
            End If
        End If
        If dialog IsNot Nothing Then dialog.Close()
        result.Code = If(Common.ErrorFlag, 99, 0)
        Return result
    End Function

End Module
