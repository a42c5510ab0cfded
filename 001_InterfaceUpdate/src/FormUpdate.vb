''' <summary>
''' When the form loads, each control from LanguageData.GetAllControls that has a Tag gets the
''' InterfaceUpdate.selectLanguageFontStyle font and the text looked up by its Tag, and the caption
''' comes from the form's own Tag. Untagged controls keep their designer text.
''' </summary>
Public Class FormUpdate

    '============================
    '画面ロード時の処理
    '============================
    Private Sub FormUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ID05_setComponentData()
    End Sub

    '============================
    'コンポーネントに言語データ設定
    '============================
    Private Sub ID05_setComponentData()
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
