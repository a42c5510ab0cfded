' Updates the firmware of a USB HID device through the HID_CP2110 DLL from an S-record file, and
' shows the form's text in a language chosen from table files. A click on OK opens the device and
' reads its firmware version. It then looks up the image file and its version in
' InterfaceUpdate.ini and, after confirmation, enters flash mode, streams the file through
' FileWrite, leaves flash mode and reads the version back. FileWrite parses each line with
' SRecord_Get, whose hex helpers keep a running checksum in g_ChkSum, and passes data records to
' FlashWordWrite, which gathers bytes into 256-byte pages in g_Data, marks dirty 16-byte blocks in
' g_Bits and flushes through _FlashWordWrite. g_devID is shared by the click, close and cleanup
' paths and is reset to 0 after each close so the next click reopens the device.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

Public Class InterfaceUpdate

    Public tableFormatData As Array

    Public tableFormatID As ArrayList
    ''' <summary>
    ''' Applied to every tagged control when a language is selected; set by ID01_setComponentData.
    ''' </summary>
    Public selectLanguageFontStyle As System.Drawing.Font
    ''' <summary>
    ''' Checked for in the current directory on load; the form closes if it is missing.
    ''' </summary>
    Const dllFileName As String = "HID_CP2110.dll"
    ''' <summary>
    ''' Full paths of the LANG\*.tbl files, in the same order as the SelectLanguageBox items, so a
    ''' selected index maps to its file.
    ''' </summary>
    Private canLanguageItemPath As ArrayList

    ''' <summary>
    ''' Win32 INI reader: copies the value of lpKeyName in section lpAppName into lpReturnedString,
    ''' up to nSize characters, or copies lpDefault when the key is missing.
    ''' </summary>
    Private Declare Function GetPrivateProfileString% _
        Lib "kernel32" _
            Alias "GetPrivateProfileStringA" ( _
                ByVal lpAppName$, _
                ByVal lpKeyName$, _
                ByVal lpDefault$, _
                ByVal lpReturnedString As StringBuilder, _
                ByVal nSize%, _
                ByVal lpFileName$)

    Const ProductID As Integer = &HEA80
    Const VendorID As Integer = &H10C4
    ''' <summary>
    ''' Sum of the bytes decoded from the current S-record, kept to 8 bits by C2toHex; on a valid
    ''' line it totals &amp;HFF once the checksum byte is included.
    ''' </summary>
    Dim g_ChkSum As UInt16
    ''' <summary>
    ''' 256-aligned flash address of the page held in g_Data(0..&amp;HFF).
    ''' </summary>
    Dim g_Address As UInt32
    ''' <summary>
    ''' Two 256-byte pages: the page being built at g_Address and the next one, which holds only the
    ''' spill of a record crossing the page end until FlashWordWrite moves it down.
    ''' </summary>
    Dim g_Data(511) As Byte
    ''' <summary>
    ''' Bit n of the low half marks bytes n*16..n*16+15 of the first page as written, the high half
    ''' the same for the second page; 0 means nothing is pending.
    ''' </summary>
    Dim g_Bits As UInt32

    Dim g_devID As Long

    Private Declare Function HID_CP2110_Close Lib "HID_CP2110" (ByVal devID As Integer) As Integer
    Private Declare Function HID_CP2110_FlashEnv Lib "HID_CP2110" () As Integer
    Private Declare Function HID_CP2110_FlashExit Lib "HID_CP2110" () As Integer
    Private Declare Function HID_CP2110_FlashWordWrite Lib "HID_CP2110" _
                     (ByVal Address As UInt32, ByVal Len As Integer, ByVal Data() As Byte) As Integer
    Private Declare Function HID_CP2110_Open Lib "HID_CP2110" (ByVal ProductID As Integer, ByVal VendorID As Integer, ByRef devID As Integer) As Integer
    Private Declare Function HID_CP2110_ReadVersion Lib "HID_CP2110" (ByVal FirmwareVersion As String, ByVal Dllversion As String) As Integer

    ''' <summary>
    ''' Each DLL call must return 0 before the next step runs; failures before flashing end in
    ''' DialogVI below, failures during or after it in DialogNG.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try
            Dim FirmwareVersion As String
            Dim Dllversion As String

            Dim reterr As Long

            ' After a Retry g_devID is still set, so the open is skipped and the existing handle
            ' is reused.
            If 0 = g_devID Then
                reterr = HID_CP2110_Open(ProductID, VendorID, g_devID)
            Else
                reterr = 0
            End If

            If 0 = reterr Then
                Dllversion = "00.00"
                ' 80-character buffer for the DLL to fill; only the text before its first null
                ' character is shown.
                FirmwareVersion = Space(80)
                reterr = HID_CP2110_ReadVersion(FirmwareVersion, Dllversion)
            End If

            If 0 = reterr Then
                Dim confirmDialog As New Dialog1()

                Dim inFileName As New StringBuilder()
                Dim inVersion As New StringBuilder()
                ' Buffer sizes in characters, passed as nSize; 260 matches the Windows path limit.
                inFileName.Capacity = 260
                inVersion.Capacity = 11

                Dim iniFilePath As String = System.Windows.Forms.Application.StartupPath & "\InterfaceUpdate.ini"

                ' motnam names the S-record file beside the executable; version is only displayed
                ' so the user can compare it with the device.
                GetPrivateProfileString("data", "motnam", "??.??", inFileName, inFileName.Capacity, iniFilePath)
                GetPrivateProfileString("data", "version", "??.??", inVersion, inVersion.Capacity, iniFilePath)

                ' Opened before the dialog, so a missing file throws to the outer Catch, which
                ' shows the message and closes the form; the Closing handler then releases the
                ' device.
                Dim sr As New System.IO.StreamReader(System.Windows.Forms.Application.StartupPath & "\" & inFileName.ToString)

                confirmDialog.TextBox1.Text = FirmwareVersion.Substring(0, FirmwareVersion.IndexOf(vbNullChar))
                confirmDialog.TextBox2.Text = inVersion.ToString

                Me.Visible = False
                confirmDialog.ShowDialog(Me)
                Me.Visible = True

                ' Retry returns to the form with the device still open, OK flashes, and any other
                ' result closes both the device and the form.
                Select Case confirmDialog.DialogResult
                    Case DialogResult.Retry
                        sr.Close()
                        Exit Sub
                    Case DialogResult.OK
                        Dim updateForm As New FormUpdate()
                        Dim verifyForm As New FormVerify()

                        OK_Button.Enabled = False
                        Cancel_Button.Enabled = False

                        ' DoEvents lets the progress form paint before the blocking flash calls.
                        updateForm.Show(Me)
                        Application.DoEvents()

                        reterr = HID_CP2110_FlashEnv()
                        If 0 = reterr Then
                            Dim ngDialog As New DialogNG()

                            Try
                                ' A malformed record, a checksum mismatch or a failed page write
                                ' all surface here as ApplicationException.
                                FileWrite(sr)
                                sr.Close()
                                reterr = HID_CP2110_FlashExit()
                                If 0 = reterr Then
                                    updateForm.Close()

                                    verifyForm.Show(Me)
                                    Application.DoEvents()

                                    Thread.Sleep(1000)

                                    FirmwareVersion = Space(80)
                                    reterr = HID_CP2110_ReadVersion(FirmwareVersion, Dllversion)
                                    ' Closed before the result is checked, so both outcomes leave
                                    ' no handle open.
                                    HID_CP2110_Close(g_devID)
                                    g_devID = 0
                                    If 0 = reterr Then

                                        Dim okDialog As New DialogOK()

                                        verifyForm.Close()
                                        okDialog.TextBox1.Text = FirmwareVersion.Substring(0, FirmwareVersion.IndexOf(vbNullChar))
                                        Me.Visible = False
                                        okDialog.ShowDialog(Me)

                                        Me.Close()
                                        Exit Sub
                                    End If
                                End If
                                ' Reached only when FlashExit or the second version read fails,
                                ' which sends those failures down the same DialogNG path as a bad
                                ' file.
                                Throw New System.ApplicationException("")
                            Catch ex As ApplicationException
                                updateForm.Close()
                                verifyForm.Close()
                                Me.Visible = False
                                ngDialog.ShowDialog(Me)
                                Me.Visible = True
                                Me.Close()
                                Exit Sub

                            Catch ex As Exception
                                updateForm.Close()
                                verifyForm.Close()
                                MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Me.Close()
                                Exit Sub
                            Finally
                                sr.Close()
                            End Try
                        Else
                            ' The buttons are re-enabled so another attempt is possible if
                            ' DialogVI below leaves the form open.
                            sr.Close()
                            OK_Button.Enabled = True
                            Cancel_Button.Enabled = True
                            updateForm.Close()
                        End If
                    Case Else
                        sr.Close()
                        HID_CP2110_Close(g_devID)
                        g_devID = 0
                        Me.Close()
                        Exit Sub
                End Select
            End If

            ' Reached when the device can't be opened or read, or can't enter flash mode. DialogVI's
            ' Cancel decides whether the form closes.
            HID_CP2110_Close(g_devID)
            g_devID = 0

            Dim notFoundDialog As New DialogVI()

            If notFoundDialog.ShowDialog(Me) = DialogResult.Cancel Then
                Me.Close()
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Types 1 to 3 carry data and go to FlashWordWrite; types 0 and 4 to 9 are skipped, and a -1
    ''' from SRecord_Get aborts with ApplicationException.
    ''' </summary>
    Private Sub FileWrite(ByVal srFile As System.IO.StreamReader)
        Dim Address As UInt32
        Dim bytes() As Byte
        Dim Len As Integer
        Dim Data(255) As Byte
        Dim SRno As Integer

        ' Starting with nothing pending makes the first data record clear the whole buffer.
        g_Bits = 0

        While Not srFile.EndOfStream
            bytes = System.Text.Encoding.UTF8.GetBytes(srFile.ReadLine())
            ' A line starting with &H1A (Ctrl-Z) ends the input early.
            If &H1A = bytes(0) Then
                Exit While
            End If
            SRno = SRecord_Get(bytes, Address, Len, Data)

            Select Case SRno
                Case 0
                    'nothing...
                Case 1, 2, 3
                    FlashWordWrite(Address, Len, Data)
                Case 4, 5, 6
                    'nothing...
                Case 7, 8, 9
                    'nothing...
                Case Else
                    Throw New System.ApplicationException("")
            End Select

        End While

        ' The last page is still pending, because FlashWordWrite writes a page only when a later
        ' record leaves it.
        If 0 <> g_Bits Then
            If 0 <> _FlashWordWrite() Then
                Throw New System.ApplicationException("")
            End If
        End If
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Maps an in-page offset to its block bit: &amp;H30 shifted right by 4 gives 3, so the result
    ''' is 8 (bit 3); callers mask offsets with &amp;HF0, keeping the shift within 0 to 15.
    ''' </summary>
    Private Function Adr2Bit(ByVal adr As UInt32) As UInt32
        Dim tmp As UInt32

        tmp = adr >> 4
        tmp = 1 << tmp

        Return tmp
    End Function
    ''' <summary>
    ''' Bytes no record touches are therefore sent as &amp;HFF in a full-page write.
    ''' </summary>
    Private Sub FlashBuffClear(ByVal endIndex As Integer)
        For ix As Integer = 0 To endIndex
            g_Data(ix) = &HFF
        Next
    End Sub
    ''' <summary>
    ''' Counts set bits by adding neighbouring 1-, 2-, 4-, 8- and 16-bit fields in parallel; for
    ''' example &amp;HC (1100) gives 2.
    ''' </summary>
    Private Function Calc_Bits(ByVal bits As UInt32) As Integer
        bits = (bits And &H55555555) + ((bits >> 1) And &H55555555)
        bits = (bits And &H33333333) + ((bits >> 2) And &H33333333)
        bits = (bits And &HF0F0F0F) + ((bits >> 4) And &HF0F0F0F)
        bits = (bits And &HFF00FF) + ((bits >> 8) And &HFF00FF)
        bits = (bits And &HFFFF) + ((bits >> 16) And &HFFFF)

        Return bits
    End Function
    ''' <summary>
    ''' Writes the page at g_Address from the low 16 block bits only: a single dirty block is
    ''' written alone as 16 bytes, otherwise all 256 bytes are sent. Returns the DLL result, 0 on
    ''' success.
    ''' </summary>
    Private Function _FlashWordWrite() As Integer
        Dim ibit As UInt32
        Dim retfnc As Integer
        Dim len As Integer

        ibit = g_Bits And CType(&HFFFF, UInt32)

        len = Calc_Bits(ibit)

        If 1 = len Then
            Dim WriteBuff(15) As Byte

            ' ibit - 1 sets exactly the bits below the one set bit, so their count is the block
            ' index: &H8 - 1 = 7 has 3 bits, giving offset 48 and a write at g_Address + 48.
            len = Calc_Bits(CType(ibit - 1, UInt32))
            len *= 16
            Buffer.BlockCopy(g_Data, len, WriteBuff, 0, 16)

            retfnc = HID_CP2110_FlashWordWrite(g_Address + len, 16, WriteBuff)
        Else
            ' g_Data holds 512 bytes, but only the first 256 are requested.
            retfnc = HID_CP2110_FlashWordWrite(g_Address, 256, g_Data)
        End If

        Return retfnc
    End Function

    ''' <summary>
    ''' Merges Len bytes at Address into the buffer, first flushing a pending page that lies
    ''' elsewhere, and flushing at once when the record crosses into the next page. On return g_Bits
    ''' has no high bits set and g_Data(&amp;H100..&amp;H1FF) is all &amp;HFF.
    ''' </summary>
    Private Sub FlashWordWrite(ByVal Address As UInt32, ByVal Len As Integer, ByRef Data() As Byte)
        If 0 = g_Bits Then

            FlashBuffClear(g_Data.Length - 1)

            ' Page base: &H1234 becomes &H1200.
            g_Address = Address And &HFFFFFF00

        ElseIf g_Address <> (Address And &HFFFFFF00) Then

            If 0 <> _FlashWordWrite() Then

                Throw New System.ApplicationException("")
            End If

            g_Bits = 0

            ' Only the first page needs clearing, because the second is already &HFF between
            ' calls.
            FlashBuffClear(&HFF)

            g_Address = Address And &HFFFFFF00

        End If

        Dim offStart As Integer
        Dim offDataLen As Integer

        offStart = Address And &HFF

        ' The copy may run past offset &HFF into the second page, which the 512-byte buffer has
        ' room for.
        Buffer.BlockCopy(Data, 0, g_Data, offStart, Len)

        offDataLen = &H100 - offStart

        ' A record crossing the page end, e.g. 16 bytes at &H1F8, keeps 8 bytes here and spills 8
        ' into block 0 of the next page (bit 16); a spill of more than 16 bytes marks every block
        ' of that page.
        If (offDataLen < Len) Then

            Len -= offDataLen

            If (&H10 < Len) Then
                g_Bits = g_Bits Or &HFFFF0000L
            Else
                g_Bits = g_Bits Or &H10000
            End If
            ' From here Len counts only the bytes inside the current page.
            Len = offDataLen
        End If

        ' More than 16 bytes marks the whole page. Otherwise the blocks of its first and last byte
        ' are marked: 16 bytes from &H08 reach into the block at &H10.
        If (&H10 < Len) Then
            g_Bits = g_Bits Or &HFFFF
        Else
            g_Bits = g_Bits Or Adr2Bit(Address And &HF0) Or Adr2Bit((Address + Len - 1) And &HF0)
        End If

        ' High bits mean bytes were spilled: the current page is written, then the second page and
        ' its block bits move down and become the pending page.
        If (&HFFFF < g_Bits) Then

            If 0 <> _FlashWordWrite() Then
                Throw New System.ApplicationException("")
            End If

            g_Bits = g_Bits >> 16

            Buffer.BlockCopy(g_Data, &H100, g_Data, &H0, &H100)

            For ix As Integer = &H100 To &H1FF
                g_Data(ix) = &HFF
            Next

            ' Address + &H100 falls in the following page: &H1F8 gives &H200.
            g_Address = (Address + &H100) And &HFFFFFF00

        Else
            g_Address = Address And &HFFFFFF00
        End If
    End Sub

    ''' <summary>
    ''' Accepts uppercase ASCII hex digits only and returns 0..15; anything else throws
    ''' ApplicationException, which the update reports through DialogNG.
    ''' </summary>
    Private Function CtoHex(ByVal Ch As Byte) As Byte
        Dim retpar As Byte

        If (&H30 <= Ch And Ch <= &H39) Then
            retpar = Ch - &H30
        ElseIf (&H41 <= Ch And Ch <= &H46) Then
            retpar = Ch - &H41 + 10
        Else
            Throw New System.ApplicationException("")
        End If

        Return retpar
    End Function
    ''' <summary>
    ''' Combines two digits into a byte ('3','F' gives &amp;H3F) and adds it to g_ChkSum modulo 256.
    ''' </summary>
    Private Function C2toHex(ByVal CH As Byte, ByVal CL As Byte) As Byte
        Dim retpar As Byte

        retpar = CType(CtoHex(CH) * &H10, Byte)
        retpar += CtoHex(CL)

        g_ChkSum += CType(retpar, UInt16)
        g_ChkSum = CType(g_ChkSum And CType(&HFF, UInt16), UInt16)

        Return retpar
    End Function
    ''' <summary>
    ''' Returns the record type 0..9, or -1 for a short line, a missing 'S', an unknown type, a
    ''' wrong length or a bad checksum. Only types 1 to 3 are decoded, filling Address, Len (the
    ''' data byte count) and Data (the data, then the checksum byte).
    ''' </summary>
    Private Function SRecord_Get(ByRef bytesData() As Byte, ByRef Address As UInt32, ByRef Len As Integer, ByRef Data() As Byte) As Integer

        Dim retpar As Integer

        retpar = -1
        ' Single-pass loop: Exit Do leaves early, keeping the current result.
        Do
            If (bytesData.Length < 2) Then
                Exit Do
            End If

            If (bytesData(0) <> &H53) Then
                Exit Do
            End If

            ' A type character outside '0'..'9' falls to Case Else and yields -1.
            retpar = bytesData(1) - &H30
            Select Case retpar
                Case 0
                Case 1, 2, 3 'Convert Address = 16Bits, 24Bits, 32Bits Data

                    Dim ix As Integer
                    Dim tmpLen As Integer

                    ' C2toHex accumulates into g_ChkSum, so the sum must start at 0 before the
                    ' count byte.
                    g_ChkSum = 0

                    If (bytesData.Length < 4) Then
                        retpar = -1
                        Exit Do
                    End If

                    ix = 4

                    tmpLen = C2toHex(bytesData(2), bytesData(3))

                    ' The count covers the address, data and checksum bytes at two characters
                    ' each, after 'S', the type and the count: a count of &H13 needs 42
                    ' characters.
                    If bytesData.Length <> ((tmpLen * 2) + 4) Then
                        retpar = -1
                        Exit Do
                    End If

                    ' Len ends as count - 1 - address bytes, the data byte count: S1 with count
                    ' &H13 gives 19 - 1 - 2 = 16.
                    Len = tmpLen - 1

                    Address = 0

                    ' Reads retpar + 1 address bytes, most significant first: 2 for S1, 3 for S2,
                    ' 4 for S3.
                    For addressByte As Integer = 0 To retpar
                        Address *= &H100
                        Address += C2toHex(bytesData(ix), bytesData(ix + 1))

                        ix += 2
                        Len -= 1
                    Next

                    ' 0 To Len reads one byte beyond the data, the checksum, so it joins the sum
                    ' and lands in Data(Len).
                    For dataIndex As Integer = 0 To Len
                        Data(dataIndex) = C2toHex(bytesData(ix), bytesData(ix + 1))
                        ix += 2
                    Next

                    If (&HFF <> g_ChkSum) Then
                        retpar = -1
                    End If
                Case 4, 5, 6 'not convert !!
                Case 7, 8, 9
                Case Else
                    retpar = -1

            End Select
            Exit Do
        Loop

        Return retpar
    End Function
    ''' <summary>
    ''' Releases a handle still held when the form closes, for example after a Retry or an error
    ''' path that closes the form directly.
    ''' </summary>
    Private Sub InterfaceUpdate_Closing(ByVal sender As System.Object, _
                                        ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If 0 <> g_devID Then
            HID_CP2110_Close(g_devID)
        End If
    End Sub
    
    ''' <summary>
    ''' The list is filled before the DLL check; setting Text to the default language can select a
    ''' matching item and so load its table.
    ''' </summary>
    Private Sub InterfaceUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        createComboBoxCollection(SelectLanguageBox)
        If System.IO.File.Exists(dllFileName) = False Then
            MessageBox.Show(LanguageData.getLanguageData("FF0020"), "")
            Close()
        End If
        SelectLanguageBox.Text = LanguageData.getDefaultLanguage()
    End Sub

    Private Sub setAllTextData(langType As String)
        Dim tableText As String = ""
        Try
            Dim dataFilePath As String = "LANG\" + langType
            ' These two tables are read as Shift-JIS, every other one as code page 1200 (UTF-16
            ' little-endian).
            If langType = "LangJapanese.tbl" Or langType = "LangEnglish.tbl" Then
                Dim streamReader As New System.IO.StreamReader(dataFilePath, Encoding.GetEncoding("shift_jis"))

                tableText = streamReader.ReadToEnd()
                streamReader.Close()
            Else
                Dim streamReader As New System.IO.StreamReader(dataFilePath, Encoding.GetEncoding(1200))

                tableText = streamReader.ReadToEnd()
                streamReader.Close()
            End If
            LanguageData.languageTableDeliminator(tableText)
        Catch ex As Exception
            MessageBox.Show("Language table file open error.", "")
            Me.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Adds file names to the combo box and full paths to canLanguageItemPath in the same order; if
    ''' the folder can't be read, an error message is shown and the form closes.
    ''' </summary>
    Private Sub createComboBoxCollection(ByRef comboBox As Object)
        canLanguageItemPath = New ArrayList()
        SelectLanguageBox.Items.Clear()
        Dim langPath As String = IO.Directory.GetCurrentDirectory() + "\LANG"
        Try
            Dim tableFiles As String() = System.IO.Directory.GetFiles(langPath, "*.tbl")
            For Each file As String In tableFiles
                canLanguageItemPath.Add(file)
                SelectLanguageBox.Items.Add(System.IO.Path.GetFileName(file))
            Next
        Catch ex As Exception
            MessageBox.Show("LanguageTableFileOpenError.", "")
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Each control with a Tag gets the language font and the text keyed by its tag; the form title
    ''' is keyed by the form's own Tag.
    ''' </summary>
    Private Sub ID01_setComponentData()
        selectLanguageFontStyle = LanguageData.getLanguageFontStyle()

        Dim allControls As Control() = LanguageData.GetAllControls(Me)

        For Each ctrl As Control In allControls
            If ctrl.Tag <> Nothing Then
                ctrl.Font = selectLanguageFontStyle
                ctrl.Text = LanguageData.getLanguageData(CStr(ctrl.Tag))
            End If
        Next

        Me.Text = LanguageData.getLanguageData(CStr(Me.Tag))
    End Sub

    ''' <summary>
    ''' Errors are swallowed, so relabeling still runs when no item is selected (index -1) or the
    ''' table load fails.
    ''' </summary>
    Private Sub SelectLanguageBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SelectLanguageBox.SelectedIndexChanged
        Try
            setAllTextData(System.IO.Path.GetFileName(canLanguageItemPath(SelectLanguageBox.SelectedIndex)))
        Catch ex As Exception

        End Try
        Me.ID01_setComponentData()
    End Sub
End Class
