Imports System.Reflection
Imports System.Threading

''' <summary>
''' Answers what the program shows, as a person would: it reads each message box and presses its
''' first button (OK, or Yes), and fills the install-folder dialog with the entries a test gives,
''' one at a time, each confirmed with 続行. An entry of Nothing presses 中止 instead.
''' </summary>
Friend Class Person
    Implements IDisposable

    ''' <summary>The text of each message box, in the order they were shown.</summary>
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly entries As Queue(Of String)
    Private ReadOnly watcher As Thread
    Private ReadOnly answered As New HashSet(Of Form)
    Private busy As Boolean
    Private done As Boolean

    Public Sub New(ParamArray folderEntries() As String)
        entries = New Queue(Of String)(folderEntries)
        watcher = New Thread(AddressOf Watch)
        watcher.IsBackground = True
        watcher.Start()
    End Sub

    Private Sub Watch()
        Dim boxType As Type = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic)
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        While Not done
            Thread.Sleep(100)
            Try
                Dim forms() As Form = Application.OpenForms.Cast(Of Form)().ToArray()
                Dim box As Form = forms.FirstOrDefault(Function(f) f.GetType() Is boxType AndAlso f.Visible AndAlso Not answered.Contains(f))
                If box IsNot Nothing Then
                    answered.Add(box)
                    SyncLock Messages
                        Messages.Add(CStr(boxType.GetField("msgbox_text", flags).GetValue(box)))
                    End SyncLock
                    Dim buttons() As Button = CType(boxType.GetField("buttons", flags).GetValue(box), Button())
                    box.BeginInvoke(New MethodInvoker(AddressOf buttons(0).PerformClick))
                    Continue While
                End If
                Dim folderDialog As frmInstallDir = forms.OfType(Of frmInstallDir)().FirstOrDefault(Function(f) f.Visible)
                If folderDialog IsNot Nothing AndAlso Not busy AndAlso entries.Count > 0 Then
                    Dim entry As String = entries.Dequeue()
                    busy = True
                    folderDialog.BeginInvoke(New MethodInvoker(
                        Sub()
                            If entry Is Nothing Then
                                folderDialog.btnExit.PerformClick()
                            Else
                                folderDialog.txtAppPath.Text = entry
                                folderDialog.btnContinue.PerformClick()
                            End If
                            busy = False
                        End Sub))
                End If
            Catch ex As Exception
                ' A form that closes while it is looked at is looked at again on the next round.
            End Try
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        done = True
        watcher.Join()
    End Sub

End Class
