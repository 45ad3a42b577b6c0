''' <summary>
''' Checks the dialog MainSteps.OpenDialog opens: its rows and icons per step, the job counter it
''' advances, its closing and disposal, and a failing start.
''' </summary>
Public Class ProgressDialogTests

    <Fact>
    Public Sub RowsIconsAndCounterFollowTheSteps()
        Common.OSID = 10
        Common.installMode = 0
        Common.jobCounter = 0
        Common._JOB_COUNT = 0
        ' For OSID 10 in install mode 0, the list has four rows and four icons; opening gives row
        ' 0 icon 3 and advances jobCounter to 1.
        Dim dialog As ProgressDialog = MainSteps.OpenDialog()
        Dim list As ListView = MainSteps.FormOf(dialog).ListView1
        Assert.Equal(4, list.SmallImageList.Images.Count)
        Assert.Equal(4, list.Items.Count)
        Assert.Equal(3, list.Items(0).ImageIndex)
        Assert.Equal(1, Common.jobCounter)

        dialog.ImageNow = Common.jobCounter - 1
        Assert.Equal(0, list.Items(0).ImageIndex)
        dialog.ImageOK = Common.jobCounter - 1
        Assert.Equal(1, list.Items(0).ImageIndex)
        ' Setting Value advances jobCounter to 2, so ImageError at jobCounter - 1 marks row 1.
        dialog.Value = Common.jobCounter
        Assert.Equal(2, Common.jobCounter)
        dialog.ImageError = Common.jobCounter - 1
        Assert.Equal(2, list.Items(1).ImageIndex)

        Dim form As frmMain = MainSteps.FormOf(dialog)
        dialog.Close()
        Assert.True(Threading.SpinWait.SpinUntil(Function() form.IsDisposed, 5000))
        dialog.Message = String.Empty
        dialog.Dispose()
        Call New ProgressDialog().Dispose()
    End Sub

    <Fact>
    Public Sub FailedStartIsThrownToShow()
        Dim dialog As New ProgressDialog
        ' A Value past Maximum makes ShowProgress throw, and the exception is of exactly type
        ' Exception.
        dialog.Value = dialog.Maximum + 1
        Assert.Throws(Of Exception)(AddressOf dialog.ShowProgress)
    End Sub

End Class
