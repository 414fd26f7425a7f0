<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    <Fact>
    Public Sub StartShowsTheCaptionAndQuitClosesTheDialog()
        Dim sShown As String = Nothing
        Dim bStillOpen As Boolean = False
        ' Runs on every idle of the dialog's message loop. The first time the form is open, it
        ' records the caption and clicks quit. If the form is still visible on a later idle, it
        ' records that and closes the form so Main can return.
        Dim onIdle As EventHandler =
            Sub()
                Dim f = Application.OpenForms.OfType(Of frm_Update)().FirstOrDefault()
                If f Is Nothing Then Return
                If sShown Is Nothing Then
                    sShown = f.Controls.Find("lab_Sm", True)(0).Text
                    CType(f.Controls.Find("butt_quit", True)(0), Button).PerformClick()
                ElseIf Not f.Visible Then
                    Return
                Else
                    bStillOpen = True
                    f.Close()
                End If
            End Sub
        AddHandler Application.Idle, onIdle
        Try
            ' Returns only once the dialog's message loop has ended, so the asserts see the final
            ' state.
            Update_M.Main({"Shop", "门店系统"})
        Finally
            RemoveHandler Application.Idle, onIdle
        End Try
        Assert.Equal("正在检测【门店系统】的应用更新", sShown)
        Assert.False(bStillOpen)
    End Sub
End Class
