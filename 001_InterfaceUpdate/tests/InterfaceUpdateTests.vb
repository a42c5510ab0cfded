Imports System.IO
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program's jobs, run from its start with the device library's stand-in beside it. Each
''' job's scenario runs in a process of its own (FormDriver) and returns what it saw.
''' </summary>
Public Class InterfaceUpdateTests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates the file, so the constructor deletes it at once: FlashImage then
    ''' returns an empty array unless the job wrote the file, which the failure tests assert.
    ''' </summary>
    Private ReadOnly flash As String = Path.GetTempFileName()

    ''' <summary>
    ''' xUnit builds a new instance per test, so this runs before each one; parallel runs are off
    ''' because tests share this process's environment and the ini and firmware files in OutDir.
    ''' </summary>
    Public Sub New()
        File.Delete(flash)
        ' Process.Start copies this process's environment to the job, which is how these values
        ' and IU_WORK reach it.
        Environment.SetEnvironmentVariable("HID_CP2110_FLASH", flash)
        ' The "01.00" the update test expects in Dialog1's first box and read back in DialogOK;
        ' the ini supplies the "01.10".
        Environment.SetEnvironmentVariable("HID_CP2110_VERSION", "01.00")
        ' Cleared because the no-device test sets it.
        Environment.SetEnvironmentVariable("HID_CP2110_ABSENT", Nothing)
        FormDriver.WriteIni("InterfaceUpdate.mot", "01.10")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(flash)
        Environment.SetEnvironmentVariable("HID_CP2110_ABSENT", Nothing)
        ' Restores the default firmware name after tests that point the ini at pages.mot, bad.mot
        ' or missing.mot.
        FormDriver.WriteIni("InterfaceUpdate.mot", "01.10")
    End Sub

    Private Shared Function Firmware(ByVal name As String, ParamArray lines As String()) As String
        ' Written beside the program and named in the ini by bare name; lines are CRLF-joined with
        ' a final CRLF.
        File.WriteAllText(Path.Combine(FormDriver.OutDir, name), String.Join(vbCrLf, lines) & vbCrLf)
        Return name
    End Function

    Private Function FlashImage() As Byte()
        Return If(File.Exists(flash), File.ReadAllBytes(flash), New Byte() {})
    End Function

    ''' <summary>A folder to start in, with the language tables and, if asked, the device library.</summary>
    Private Shared Function WorkFolder(ByVal withLibrary As Boolean) As String
        Dim work As String = Path.Combine(Path.GetTempPath(), "iu-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(work, "LANG"))
        ' The program reads its tables from LANG\ relative to the current folder, which Run sets
        ' to this folder.
        For Each tbl As String In Directory.GetFiles(Path.Combine(FormDriver.OutDir, "LANG"))
            File.Copy(tbl, Path.Combine(work, "LANG", Path.GetFileName(tbl)))
        Next
        ' Leaving the library out is what the no-library test relies on.
        If withLibrary Then File.Copy(Path.Combine(FormDriver.OutDir, "HID_CP2110.dll"), Path.Combine(work, "HID_CP2110.dll"))
        Return work
    End Function

    ' ---- scenarios, run in the job's process ----

    Public Shared Function StartAndExit() As String()
        Dim shown As New List(Of String)
        Dim driver As New FormDriver()
        ' Items are sorted so the folder's listing order can't change the result; Cancel then ends
        ' the run.
        driver.Answer("InterfaceUpdate", Sub(f)
                                             Dim box = CType(f.Controls.Find("SelectLanguageBox", True)(0), ComboBox)
                                             shown.Add(f.Text)
                                             shown.Add(box.Text)
                                             shown.AddRange(box.Items.Cast(Of String)().OrderBy(Function(s) s))
                                             FormDriver.Click("Cancel_Button")(f)
                                         End Sub)
        ' OutDir holds the library beside the exe, so the program starts normally.
        driver.Run(FormDriver.OutDir)
        Return shown.ToArray()
    End Function

    Public Shared Function StartWithoutLibrary() As String()
        Dim message As String = Nothing
        Dim driver As New FormDriver()
        ' No later step is queued, so the job only returns if the program ends once the box is
        ' closed; otherwise the 30-second watchdog in Main exits with code 2.
        driver.Answer("MessageBoxForm", Sub(f)
                                            message = FormDriver.MessageText(f)
                                            f.Close()
                                        End Sub)
        driver.Run(Environment.GetEnvironmentVariable("IU_WORK"))
        Return {message}
    End Function

    Public Shared Function ChooseTables() As String()
        Dim shown As New List(Of String)
        Dim driver As New FormDriver()
        driver.Answer("InterfaceUpdate", Sub(f)
                                             Dim box = CType(f.Controls.Find("SelectLanguageBox", True)(0), ComboBox)
                                             For Each table As String In {"LangJapanese.tbl", "LangTest.tbl"}
                                                 ' Each choice relabels the form before the next one;
                                                 ' the row records title, Label4, OK_Button and
                                                 ' Label4's font size.
                                                 box.SelectedItem = table
                                                 shown.Add(f.Text & "|" & FormDriver.Text(f, "Label4") & "|" & FormDriver.Text(f, "OK_Button") & "|" & f.Controls.Find("Label4", True)(0).Font.Size)
                                             Next
                                             FormDriver.Click("Cancel_Button")(f)
                                         End Sub)
        driver.Run(Environment.GetEnvironmentVariable("IU_WORK"))
        Return shown.ToArray()
    End Function

    Public Shared Function UpdateNow() As String()
        Dim shown As New List(Of String)
        Dim driver As New FormDriver()
        ' Steps fire only in queue order, each when its form is in front: Next on the main form,
        ' then OK in Dialog1 after reading both version boxes, then OK in DialogOK.
        driver.Answer("InterfaceUpdate", FormDriver.Click("OK_Button")) _
              .Answer("Dialog1", Sub(f)
                                     shown.Add(FormDriver.Text(f, "TextBox1") & "|" & FormDriver.Text(f, "TextBox2"))
                                     FormDriver.Click("OK_Button")(f)
                                 End Sub) _
              .Answer("DialogOK", Sub(f)
                                      shown.Add(FormDriver.Text(f, "TextBox1"))
                                      FormDriver.Click("OK_Button")(f)
                                  End Sub)
        driver.Run(FormDriver.OutDir)
        ' Form names come first, then the recorded texts, giving three names followed by two
        ' strings.
        Return driver.Seen.Concat(shown).ToArray()
    End Function

    Public Shared Function UpdateFails() As String()
        Dim driver As New FormDriver()
        ' If the update reached DialogOK instead, no step would match and the watchdog would end
        ' the job, which RunScenario turns into an exception.
        driver.Answer("InterfaceUpdate", FormDriver.Click("OK_Button")) _
              .Answer("Dialog1", FormDriver.Click("OK_Button")) _
              .Answer("DialogNG", FormDriver.Click("OK_Button"))
        driver.Run(FormDriver.OutDir)
        Return driver.Seen.ToArray()
    End Function

    Public Shared Function FirmwareMissing() As String()
        Dim message As String = Nothing
        Dim driver As New FormDriver()
        driver.Answer("InterfaceUpdate", FormDriver.Click("OK_Button")) _
              .Answer("MessageBoxForm", Sub(f)
                                            message = FormDriver.MessageText(f)
                                            f.Close()
                                        End Sub)
        driver.Run(FormDriver.OutDir)
        Return {message}
    End Function

    Public Shared Function NoDevice() As String()
        Dim driver As New FormDriver()
        ' The main form is queued twice: OK in the first DialogVI must bring it back to the front
        ' before the third step can fire.
        driver.Answer("InterfaceUpdate", FormDriver.Click("OK_Button")) _
              .Answer("DialogVI", FormDriver.Click("OK_Button")) _
              .Answer("InterfaceUpdate", FormDriver.Click("OK_Button")) _
              .Answer("DialogVI", FormDriver.Click("Cancel_Button"))
        driver.Run(FormDriver.OutDir)
        Return driver.Seen.ToArray()
    End Function

    Public Shared Function RetryThenCancel() As String()
        Dim devId As Object = Nothing
        Dim driver As New FormDriver()
        driver.Answer("InterfaceUpdate", FormDriver.Click("OK_Button")) _
              .Answer("Dialog1", FormDriver.Click("Retry_Button")) _
              .Answer("InterfaceUpdate", Sub(f)
                                             ' Reads the main form's private g_devID by reflection
                                             ' after Retry has returned to it.
                                             devId = f.GetType().GetField("g_devID", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                                             FormDriver.Click("OK_Button")(f)
                                         End Sub) _
              .Answer("Dialog1", FormDriver.Click("Cancel_Button"))
        driver.Run(FormDriver.OutDir)
        Return driver.Seen.Concat({CStr(devId)}).ToArray()
    End Function

    ' ---- tests ----

    <Fact>
    Public Sub StartShowsDefaultLanguageWithBothTablesAndExitEndsIt()
        ' The English title and selection hold only while the test process's UI language isn't
        ' Japanese, since getDefaultLanguage picks the table from it.
        Assert.Equal({"Interface Update", "LangEnglish.tbl", "LangEnglish.tbl", "LangJapanese.tbl"}, FormDriver.RunScenario(NameOf(StartAndExit)))
    End Sub

    <Fact>
    Public Sub WithoutTheDeviceLibraryItSaysSoAndCloses()
        Dim work As String = WorkFolder(False)
        Environment.SetEnvironmentVariable("IU_WORK", work)
        Try
            Assert.Equal({"HID_CP2110.dll was not found."}, FormDriver.RunScenario(NameOf(StartWithoutLibrary)))
        Finally
            ' Finally removes the folder even when the assertion fails.
            Directory.Delete(work, True)
        End Try
    End Sub

    <Fact>
    Public Sub ChoosingATableRelabelsTheTaggedControlsWithItsFont()
        Dim work As String = WorkFolder(True)
        ' Tables other than the two shipped ones are read as UTF-16.
        File.WriteAllText(Path.Combine(work, "LANG", "LangTest.tbl"),
                          "FONT=DejaVu Sans,12" & vbCrLf & "000020=Τίτλος" & vbCrLf & "010022=Γλώσσα" & vbCrLf & "000023=Επόμενο" & vbCrLf, Encoding.Unicode)
        Environment.SetEnvironmentVariable("IU_WORK", work)
        Try
            ' Japanese first, then the test table: its FONT line "DejaVu Sans,12" gives the 12,
            ' and codes 000020, 010022 and 000023 land on the title, Label4 and OK_Button.
            Assert.Equal({"インタフェース アップデート|言語：|次へ|9", "Τίτλος|Γλώσσα|Επόμενο|12"}, FormDriver.RunScenario(NameOf(ChooseTables)))
        Finally
            Directory.Delete(work, True)
        End Try
    End Sub

    <Fact>
    Public Sub NextShowsBothVersionsThenFlashesAndReportsTheVersionReadBack()
        Assert.Equal({"InterfaceUpdate", "Dialog1", "DialogOK", "01.00|01.10", "01.00"}, FormDriver.RunScenario(NameOf(UpdateNow)))

        ' The ini from the constructor names InterfaceUpdate.mot, whose data is expected at offset
        ' &H1000 as bytes 0 to 63.
        Assert.Equal(Enumerable.Range(0, 64).Select(Function(i) CByte(i)).ToArray(), FlashImage().Skip(&H1000).Take(64).ToArray())
    End Sub

    <Fact>
    Public Sub RecordsAcrossAPageBoundaryLandAtTheirAddressesWithErasedGaps()
        Dim a As Byte() = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Dim b As Byte() = Enumerable.Range(&H21, 16).Select(Function(i) CByte(i)).ToArray()
        Dim c As Byte() = Enumerable.Range(&H41, 16).Select(Function(i) CByte(i)).ToArray()
        Dim d As Byte() = Enumerable.Range(&H61, 16).Select(Function(i) CByte(i)).ToArray()
        ' Records are out of address order and use S1, S2 and S3 (2-, 3- and 4-byte addresses), so
        ' placement must follow each record's address, not its position in the file.
        FormDriver.WriteIni(Firmware("pages.mot",
                                     FormDriver.SRecord(0, 0, Encoding.ASCII.GetBytes("pages")),
                                     FormDriver.SRecord(3, &H300UI, c),
                                     FormDriver.SRecord(1, &HF8UI, a),
                                     FormDriver.SRecord(2, &H110UI, b),
                                     FormDriver.SRecord(1, &H408UI, d),
                                     FormDriver.SRecord(7, 0, New Byte() {})), "01.10")

        ' Its output is not checked; only the flash image is.
        FormDriver.RunScenario(NameOf(UpdateNow))

        Dim image As Byte() = FlashImage()
        ' a runs from &HF8 to &H107, across the &H100 boundary.
        Assert.Equal(a, image.Skip(&HF8).Take(16).ToArray())
        Assert.Equal(b, image.Skip(&H110).Take(16).ToArray())
        Assert.Equal(c, image.Skip(&H300).Take(16).ToArray())
        ' Alone in its page and across two blocks: both blocks are written.
        Assert.Equal(d, image.Skip(&H408).Take(16).ToArray())
        ' The page at &H100 holds two records and is written whole: its other bytes are erased.
        Assert.All(image.Skip(&H108).Take(8), Sub(x) Assert.Equal(&HFF, x))
        ' &H120 + &HE0 = &H200: everything after b up to the next page boundary.
        Assert.All(image.Skip(&H120).Take(&HE0), Sub(x) Assert.Equal(&HFF, x))
        ' The 8 bytes before a, in the page below &H100, are erased as well.
        Assert.All(image.Skip(&HF0).Take(8), Sub(x) Assert.Equal(&HFF, x))
    End Sub

    ''' <summary>
    ''' The correct checksum is &amp;H64: &amp;H13 + &amp;H10 + &amp;H00 + (0+1+…+15 = &amp;H78) =
    ''' &amp;H9B, and &amp;HFF − &amp;H9B = &amp;H64. So the first record has a wrong checksum, the
    ''' second has the right one in lower-case hex, and the third has no checksum byte though its
    ''' count &amp;H13 promises 19 bytes.
    ''' </summary>
    <Theory>
    <InlineData("S1131000000102030405060708090A0B0C0D0E0F65")>
    <InlineData("S1131000000102030405060708090a0b0c0d0e0f64")>
    <InlineData("S1131000000102030405060708090A0B0C0D0E0F")>
    Public Sub ABadRecordAbortsTheUpdateInDialogNG(ByVal record As String)
        ' The S9 line is valid: &H03 + &H10 + &H00 = &H13, and &HFF − &H13 = &HEC.
        FormDriver.WriteIni(Firmware("bad.mot", record, "S9031000EC"), "01.10")

        Assert.Equal({"InterfaceUpdate", "Dialog1", "DialogNG"}, FormDriver.RunScenario(NameOf(UpdateFails)))
        ' Nothing reached the flash file: a bad record must stop the update before any write.
        Assert.Empty(FlashImage())
    End Sub

    <Fact>
    Public Sub AMissingFirmwareFileShowsItsErrorMessage()
        FormDriver.WriteIni("missing.mot", "01.10")

        ' Only checks that the message names the file.
        Assert.Contains("missing.mot", FormDriver.RunScenario(NameOf(FirmwareMissing))(0))
    End Sub

    <Fact>
    Public Sub WithNoDeviceDialogVIRetriesOnOkAndClosesOnCancel()
        ' Set after the constructor, so only this job sees it; Dispose clears it again.
        Environment.SetEnvironmentVariable("HID_CP2110_ABSENT", "1")

        Assert.Equal({"InterfaceUpdate", "DialogVI", "InterfaceUpdate", "DialogVI"}, FormDriver.RunScenario(NameOf(NoDevice)))
    End Sub

    <Fact>
    Public Sub RetryInDialog1KeepsTheDeviceOpenForTheNextNext()
        Dim seen As String() = FormDriver.RunScenario(NameOf(RetryThenCancel))

        Assert.Equal({"InterfaceUpdate", "Dialog1", "InterfaceUpdate", "Dialog1"}, seen.Take(4).ToArray())
        ' seen(4) is the g_devID captured after Retry returned to the main form.
        Assert.NotEqual("0", seen(4))
        ' Neither Dialog1 answer was OK, so no update ran and the flash file was never written.
        Assert.Empty(FlashImage())
    End Sub

End Class
