''' <summary>
''' At load time, a dialog that returns OK or Cancel fills in its wording from language data keyed
''' by Tag values. Every control that LanguageData.GetAllControls returns and that has a Tag set is
''' given the shared language font and a translated text. The form title is then filled from the
''' form's own Tag.
''' </summary>
Public Class DialogVI

#Region "OKボタン/Cancelボタンのクリックイベント処理"

    ''' <summary>
    ''' OKボタン・クリックイベント
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Setting DialogResult before Close hands this outcome back to the code that showed the
        ' dialog.
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    ''' <summary>
    ''' Cancelボタン・クリックイベント
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

#End Region

#Region "「DialogVI」 - ロード・イベント"

    ''' <summary>
    ''' 「DialogVI」ロード時の処理
    ''' </summary>
    Private Sub DialogVI_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ID02_setComponentData()     ' 言語データ設定

    End Sub

    ''' <summary>
    ''' 言語データ設定
    ''' </summary>
    Private Sub ID02_setComponentData()
        Dim cs As Control() = LanguageData.GetAllControls(Me)   ' コントロール配列

        For Each c As Control In cs
            ' Only tagged controls are changed; the rest keep what the designer gave them.
            If c.Tag <> Nothing Then
                c.Font = InterfaceUpdate.selectLanguageFontStyle            ' 言語フォント設定
                c.Text = LanguageData.getLanguageData(c.Tag)    ' 言語データ設定

            End If

        Next

        ' The form's own Tag selects the title text once all tagged controls are updated.
        Me.Text = LanguageData.getLanguageData(Me.Tag)  ' ダイアログタイトル設定
    End Sub

#End Region

End Class
