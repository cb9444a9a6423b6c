Imports Seldevio.Calbevio.CMU
Imports Seldevio.Calbevio.CMU.Properties

Public Class MainFormTests
   ''' <summary>
   ''' Empty entries are kept, so text ending in a newline gives a final empty string.
   ''' </summary>
   Private Shared Function LogLines(ByVal form As Form) As String()
      Return Find(form, "LogValue").Text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
   End Function

   <Fact>
   Public Sub FirstRunTitlesTheWindowAndStartsTheSaveDialogInDocuments()
      ' The settings are reached through late binding, since their type is looked up only by name.
      Dim s As Object = Settings()
      s.CallUpgrade = True
      s.DataPath = ""
      ' These saved values make the next MainForm constructor take its first-run branch, where a
      ' DataPath still empty after Upgrade becomes the Documents folder.
      s.Save()
      Using form As MainForm = Shown()
         Assert.Matches("^Cooler Monitoring Unit Event Log - Ver \d+\.\d+", form.Text)
         Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), SaveDialog(form).InitialDirectory)
      End Using
   End Sub

   <Fact>
   Public Sub OpenShowsTheVersionsAndSerialNumber()
      ' The version bytes 2 15 and 1 3 come back as 215 and 103, which show as v2.15 and v1.03.
      Cable(Unit("W2"), "fw 2 15", "hw 1 3")
      Using form As MainForm = Shown()
         Click(form, "OpenButton")
         ' The version row, left to right, and each log button's caption.
         Assert.Equal({"FW:", "v2.15", "HW:", "v1.03"}, {"FWLabel", "FWValue", "HWLabel", "HWValue"}.Select(Function(n) Find(form, n).Text))
         Assert.Equal({"Read Log", "Save As", "Erase Log", "Set Date && Time"}, {"ReadLogButton", "SaveLogButton", "EraseLogButton", "SetDateTimeButton"}.Select(Function(n) Find(form, n).Text))
         Assert.Equal("W2", Find(form, "SnValue").Text)
         ' Log is enabled only after the start-up bytes are seen and the versions are read.
         Assert.True(Find(form, "Log").Enabled)
      End Using
   End Sub

   <Fact>
   Public Sub OpenNamesAMissingUnitOrSeveralUnits()
      Using form As MainForm = Shown(), answers As New Dialogs()
         Cable()
         Click(form, "OpenButton")
         Cable(Unit("W2a"), Unit("W2b"))
         Click(form, "OpenButton")
         Assert.Contains("No CMU device was found.", answers.Texts)
         Assert.Contains("More than one instance of device was found. Please disconnect devices to make sure that none of them has port opened.", answers.Texts)
         ' Neither click opened a unit, so Log stays disabled.
         Assert.False(Find(form, "Log").Enabled)
      End Using
   End Sub

   <Fact>
   Public Sub ReadLogPutsTheNewestEventOnTopUnderTheHeader()
      ' latch 1 makes LatchFailed true; 31.06 is not a real date, and the test expects that read
      ' to fail; 99 has no EventCode name.
      Cable(Unit("W3"), "fw 2 15", "hw 1 3", "latch 1",
            "event 30.06.2026 10:00:00 1",
            "event 31.06.2026 10:00:00 2",
            "event 01.07.2026 09:15:00 99",
            "event 01.07.2026 17:20:00 16")
      Using form As MainForm = Shown()
         Click(form, "OpenButton")
         ' An Open click that comes while the log downloads is not taken.
         form.BeginInvoke(Sub() Click(form, "OpenButton"))
         ' The click queued above runs inside the download loop's DoEvents, while OpenButton is
         ' disabled.
         Click(form, "ReadLogButton")
         Dim lines() As String = LogLines(form)
         Assert.Matches("^\d\d\.\d\d\.\d{4} - \d\d:\d\d:\d\d FW: v2\.15, HW: v1\.03, SN: W3, event_latch_failed$", lines(0))
         ' Index 3 is on top and index 0 is last; code 99 leaves only the timestamp and its space,
         ' the failed index 1 becomes an error line, and the trailing newline leaves an empty last
         ' entry.
         Assert.Equal({"01.07.2026 - 17:20:00 event_start_compressing", "01.07.2026 - 09:15:00 ", "<Unknown error (1)", "30.06.2026 - 10:00:00 event_wakeup", ""}, lines.Skip(1))
         Assert.True(Find(form, "SaveLogButton").Enabled)
      End Using
      Cable(Unit("W3e"))
      Using form As MainForm = Shown()
         Click(form, "OpenButton")
         Click(form, "ReadLogButton")
         ' With no events no header line is written, only this text.
         Assert.Equal("The log is empty.", Find(form, "LogValue").Text)
      End Using
   End Sub

   <Fact>
   Public Sub SaveAsWritesTheLogAsShown()
      Cable(Unit("W4"), "event 01.07.2026 17:20:00 16")
      ' A fresh name, so the saved file holds only what this test writes.
      Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".txt")
      Using form As MainForm = Shown(), answers As New Dialogs()
         Click(form, "OpenButton")
         Click(form, "ReadLogButton")
         SaveDialog(form).FileName = file
         Click(form, "SaveLogButton")
         ' The file must match the text box character for character.
         Assert.Equal(Find(form, "LogValue").Text, IO.File.ReadAllText(file))
         Assert.Contains("Save successfully completed !", answers.Texts)
      End Using
   End Sub

   <Fact>
   Public Sub EraseLogEmptiesTheUnitsLogOnlyAfterYes()
      Cable(Unit("W5"), "event 01.07.2026 17:20:00 16")
      Using form As MainForm = Shown()
         Click(form, "OpenButton")
         Click(form, "ReadLogButton")
         Dim shown As String = Find(form, "LogValue").Text
         Using answers As New Dialogs("No")
            Click(form, "EraseLogButton")
         End Using
         ' Answering No leaves the unit, the text and SaveLogButton as they were.
         Assert.Equal(shown, Find(form, "LogValue").Text)
         Assert.True(Find(form, "SaveLogButton").Enabled)
         Using answers As New Dialogs("Yes")
            Click(form, "EraseLogButton")
            Assert.Contains("Erase process successfully completed!", answers.Texts)
         End Using
         Assert.Equal("", Find(form, "LogValue").Text)
         Assert.False(Find(form, "SaveLogButton").Enabled)
         Click(form, "ReadLogButton")
         ' The unit cleared its events on the erase command, so the count is now 0.
         Assert.Equal("The log is empty.", Find(form, "LogValue").Text)
      End Using
   End Sub

   <Fact>
   Public Sub SetDateAndTimeSetsTheUnitsClock()
      Cable(Unit("W6"))
      ' Console output is captured because the unit reports the clock it was given there, with the
      ' year as 2000 plus the sent byte.
      Dim console As New IO.StringWriter, original As IO.TextWriter = System.Console.Out
      Using form As MainForm = Shown(), answers As New Dialogs()
         Click(form, "OpenButton")
         System.Console.SetOut(console)
         Click(form, "SetDateTimeButton")
         System.Console.SetOut(original)
         ' Only the date is compared, since the seconds sent can differ from the test's own
         ' reading.
         Assert.Contains("CMU W6: clock set to " & Date.Now.ToString("dd.MM.yyyy"), console.ToString())
         Assert.Contains("Date & Time have been succesfully written.", answers.Texts)
      End Using
   End Sub

   <Fact>
   Public Sub CloseReleasesTheUnitAndSavesDataPath()
      Cable(Unit("W7"))
      Dim folder As String = IO.Path.GetTempPath()
      Using form As MainForm = Shown()
         Click(form, "OpenButton")
         SaveDialog(form).InitialDirectory = folder
         ' Closing runs FormClosing, which releases the unit and saves the dialog's folder as
         ' DataPath.
         form.Close()
      End Using
      ' A new Driver counts the unit again only because it is no longer held.
      Assert.Equal(1UI, New Driver().NumDevices)
      Assert.Equal(folder, Settings().DataPath)
      Using form As MainForm = Shown()
         ' The next window's constructor starts the dialog in the saved folder.
         Assert.Equal(folder, SaveDialog(form).InitialDirectory)
      End Using
   End Sub
End Class
