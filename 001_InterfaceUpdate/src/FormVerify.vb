''' <summary>
''' On load, any control from LanguageData.GetAllControls whose Tag is set takes the
''' InterfaceUpdate.selectLanguageFontStyle font and the language string keyed by that Tag, then the
''' title text is looked up by Me.Tag; the form's own font is left unchanged.
''' </summary>
Public Class FormVerify

    '============================
    '画面ロード時の処理
    '============================
    Private Sub FormVerify_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ID08_setComponentData()
    End Sub

    '============================
    'コンポーネントに言語データ設定
    '============================
    Private Sub ID08_setComponentData()
        Dim tList() As Control
        tList = LanguageData.GetAllControls(Me)

        'コントロール
        Dim tControl As Control
        For Each tControl In tList
            If tControl.Tag <> Nothing Then
                tControl.Font = InterfaceUpdate.selectLanguageFontStyle
                tControl.Text = LanguageData.getLanguageData(tControl.Tag)
            End If
        Next

        'フォーム
        Me.Text = LanguageData.getLanguageData(Me.Tag)
    End Sub

End Class
