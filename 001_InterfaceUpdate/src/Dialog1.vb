''' <summary>
''' Shows the step before an update and hands one of three results back to the form that opened it:
''' each button sets DialogResult to OK, Retry or Cancel and then closes. On load, every control
''' carrying a Tag is relabelled from the current language table with the font InterfaceUpdate
''' supplies, the Tag being the table code. The form's own title is relabelled the same way.
''' </summary>
Public Class Dialog1

#Region "OKボタン/戻るボタン/Cancelボタンのクリックイベント処理"

    ''' <summary>
    ''' OKボタン・クリックイベント (アップデート実行)
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    ''' <summary>
    ''' 戻るボタン・クリックイベント (デバイスを開いたままメイン画面に戻る)
    ''' </summary>
    Private Sub Retry_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Retry_Button.Click
        Me.DialogResult = DialogResult.Retry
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

#Region "「Dialog1」 - ロード・イベント"

    ''' <summary>
    ''' 「Dialog1」ロード時の処理
    ''' </summary>
    Private Sub Dialog1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ID03_setComponentData()     ' 言語データ設定

    End Sub

    ''' <summary>
    ''' 言語データ設定
    ''' </summary>
    Private Sub ID03_setComponentData()
        Dim cs As Control() = LanguageData.GetAllControls(Me)   ' コントロール配列

        For Each c As Control In cs
            If c.Tag <> Nothing Then
                c.Font = InterfaceUpdate.selectLanguageFontStyle            ' 言語フォント設定
                c.Text = LanguageData.getLanguageData(c.Tag)    ' 言語データ設定

            End If

        Next

        ' The form itself is not among the controls GetAllControls returns, so its title needs
        ' this separate lookup.
        Me.Text = LanguageData.getLanguageData(Me.Tag)  ' ダイアログタイトル設定
    End Sub

#End Region

End Class
