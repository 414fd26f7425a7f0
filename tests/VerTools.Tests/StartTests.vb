<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    <Fact>
    Public Sub StartShowsTheCaptionInTheDialog()
        Dim sShown As String = Nothing
        Dim onIdle As EventHandler =
            Sub()
                Dim f = Application.OpenForms.OfType(Of frm_Update)().FirstOrDefault()
                If f IsNot Nothing Then
                    sShown = f.Controls.Find("lab_Sm", True)(0).Text
                    f.Close()
                End If
            End Sub
        AddHandler Application.Idle, onIdle
        Try
            Update_M.Main({"Shop", "门店系统"})
        Finally
            RemoveHandler Application.Idle, onIdle
        End Try
        Assert.Equal("正在检测【门店系统】的应用更新", sShown)
    End Sub
End Class
