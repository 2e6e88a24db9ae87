Imports thongbao_gmail

Public Class FrmMailToastTests

    Private Shared Function Popup(id As String) As FrmMailToast
        Dim toast As New FrmMailToast()
        toast.SetMailInfo("Alice <alice@example.com>", "Xin chào", id)
        toast.Show()
        Return toast
    End Function

    <Fact>
    Public Sub CloseGlyphClosesIt()
        Dim toast = Popup("m1")
        Dim glyph = Field(Of Label)(toast, "btnClose")
        Assert.Equal("×", glyph.Text)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(glyph, {EventArgs.Empty})
        Assert.True(toast.IsDisposed)
    End Sub

    <Fact>
    Public Sub ClickWithoutAnIdOnlyClosesIt()
        Dim toast = Popup("")
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(toast, {EventArgs.Empty})
        Assert.True(toast.IsDisposed)
    End Sub

End Class
