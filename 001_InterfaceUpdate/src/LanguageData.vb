Imports System.Collections
Imports System.Globalization
Imports System.Text

''' <summary>
''' 言語テーブル。1行に1項目で「コード=テキスト」、FONT行は「FONT=フォント名,サイズ」。
''' 読み込んだテーブルはメインフォームの tableFormatID (コード) と tableFormatData (テキスト) に置く。
''' </summary>
Public Module LanguageData

    Const fontCode As String = "FONT"

    ''' <summary>
    ''' ユーザーの表示言語に合うテーブルファイル名
    ''' </summary>
    Public Function getDefaultLanguage() As String
        ' Only a Japanese UI language picks the Japanese table; every other language falls back to
        ' English.
        If CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "ja" Then
            Return "LangJapanese.tbl"
        End If
        Return "LangEnglish.tbl"
    End Function

    ''' <summary>
    ''' テーブルのテキストを行ごとに分け、コードとテキストを保持する
    ''' </summary>
    Public Sub languageTableDeliminator(ByVal tableText As String)
        Dim ids As New ArrayList()
        Dim texts As New ArrayList()

        ' Splitting on both CRLF and LF accepts either line ending, and blank lines are dropped.
        For Each line As String In tableText.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim sep As Integer = line.IndexOf("="c)
            ' A line with no "=" or starting with "=" is skipped; the code is trimmed but the text
            ' keeps everything after the first "=", so "A=b=c" gives code "A" and text "b=c".
            If sep > 0 Then
                ids.Add(line.Substring(0, sep).Trim())
                texts.Add(line.Substring(sep + 1))
            End If
        Next

        InterfaceUpdate.tableFormatID = ids
        InterfaceUpdate.tableFormatData = texts.ToArray()
    End Sub

    ''' <summary>
    ''' コードのテキスト。テーブル未選択のときは既定言語のテーブルを読む
    ''' </summary>
    Public Function getLanguageData(ByVal code As String) As String
        ' Loaded on first use; if the file can't be read the code itself is returned and the table
        ' stays unset, so the next call tries again.
        If InterfaceUpdate.tableFormatID Is Nothing Then
            Try
                languageTableDeliminator(IO.File.ReadAllText("LANG\" & getDefaultLanguage(), Encoding.GetEncoding("shift_jis")))
            Catch ex As Exception
                Return code
            End Try
        End If

        ' With duplicate codes the first line wins; an unknown code comes back as itself.
        Dim index As Integer = InterfaceUpdate.tableFormatID.IndexOf(code)
        If index < 0 Then
            Return code
        End If
        Return CStr(InterfaceUpdate.tableFormatData.GetValue(index))
    End Function

    ''' <summary>
    ''' テーブルのFONT行のフォント
    ''' </summary>
    Public Function getLanguageFontStyle() As Font
        ' "DejaVu Sans,12" gives family "DejaVu Sans" and size 12; Val reads only the leading
        ' number.
        Dim fontData As String() = getLanguageData(fontCode).Split(","c)
        Return New Font(fontData(0).Trim(), CSng(Val(fontData(1))))
    End Function

    ''' <summary>
    ''' 子孫を含むすべてのコントロール
    ''' </summary>
    Public Function GetAllControls(ByVal control As Control) As Control()
        Dim list As New ArrayList()

        ' Depth-first: each control comes before its descendants, and the root itself is left out.
        For Each c As Control In control.Controls
            list.Add(c)
            list.AddRange(GetAllControls(c))
        Next

        Return CType(list.ToArray(GetType(Control)), Control())
    End Function

End Module
