''' <summary>
''' Modal dialog that reports which button closed it through DialogResult and, on load, relabels
''' itself from language data. The Tag of each control and of the form serves as the lookup key.
''' Each tagged control gets the language font from InterfaceUpdate and text from LanguageData, and
''' the title comes from the form's own Tag.
''' </summary>
Public Class DialogOK

#Region "OKボタン/Cancelボタンのクリックイベント処理"

    ''' <summary>
    ''' OKボタン・クリックイベント
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' The code that opened this dialog with ShowDialog reads this value to tell OK from
        ' Cancel.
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

#Region "「DialogOK」 - ロード・イベント"

    ''' <summary>
    ''' 「DialogOK」ロード時の処理
    ''' </summary>
    Private Sub DialogOK_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ID09_setComponentData()     ' 言語データ設定

    End Sub

    ''' <summary>
    ''' 言語データ設定
    ''' </summary>
    Private Sub ID09_setComponentData()
        Dim cs As Control() = LanguageData.GetAllControls(Me)   ' コントロール配列

        For Each c As Control In cs
            ' Controls with no Tag are skipped, so they keep the font and text set in the
            ' designer.
            If c.Tag <> Nothing Then
                c.Font = InterfaceUpdate.selectLanguageFontStyle            ' 言語フォント設定
                c.Text = LanguageData.getLanguageData(c.Tag)    ' 言語データ設定

            End If

        Next

        ' The form's Tag supplies the title key and is read outside the control loop.
        Me.Text = LanguageData.getLanguageData(Me.Tag)  ' ダイアログタイトル設定
    End Sub

#End Region

End Class
