Imports DORVADEX.BpStrings

' Each test works in its own temporary folder, and no test goes through a dialog.
Public Class BpStringsTests
  Implements IDisposable

  ''' <summary>
  ''' xUnit builds a new instance of this class for each test, so every test gets its own uniquely
  ''' named folder, which Dispose then deletes together with everything in it.
  ''' </summary>
  Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "bpstrings-" & Guid.NewGuid().ToString("N"))
  ''' <summary>
  ''' Reads the ItemValue column of [Setup]. The tests that use it write only one item, so the first
  ''' value is the one just written.
  ''' </summary>
  Private Const SelectValue As String = "Select ItemValue From [Setup]"

  Public Sub New()
    Directory.CreateDirectory(mFolder)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Directory.Delete(mFolder, True)
  End Sub

  ' A new database with the [Setup] table of Setup.sql.
  Private Function NewSetupDatabase(ByVal name As String) As String
    ' Setup.sql is read from the folder of the running assembly, so it has to be copied to the
    ' test output.
    Dim lFile As String = Path.Combine(mFolder, name)
    Assert.True(VistaDbCreate(lFile))
    Assert.True(VistaDbExecute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Setup.sql")), lFile, False))
    Return lFile
  End Function

  <Fact>
  Public Sub StringGetGivesEachTypeAndThePasswordRuleOnTheFileName()
    ' Both names sit in the same folder, so only the file name can make the two passwords differ.
    Dim lGeneral As String = DorvadexStringGET(DorvadexStringTypeEnum.VDBDatabase, Path.Combine(mFolder, "Archive.vdb"))
    Dim lSystem As String = DorvadexStringGET(DorvadexStringTypeEnum.VDBDatabase, Path.Combine(mFolder, "BPSystem.VDB"))
    Assert.NotEqual("", lGeneral)
    Assert.NotEqual("", lSystem)
    Assert.NotEqual(lGeneral, lSystem)
    ' A name that only starts with bpsystem.vdb gets the general password, so the rule compares
    ' the whole file name. The lowercase name at 324 still fails to open with the general
    ' password, so the comparison ignores case.
    Assert.Equal(lGeneral, DorvadexStringGET(DorvadexStringTypeEnum.VDBDatabase, Path.Combine(mFolder, "bpsystem.vdb.old")))
    ' An empty password means the stub stores a hash of 0, which is also the value of user_version
    ' in a fresh SQLite file.
    Assert.Equal("", DorvadexStringGET(DorvadexStringTypeEnum.VDBDatabase, Path.Combine(mFolder, "BPLicenze2026.vdb")))
    Assert.Equal("{CC13F5C5-A49E-4CE6-B679-89A4765A617D}", DorvadexStringGET(DorvadexStringTypeEnum.AppGUID))
    Assert.Equal("", DorvadexStringGET(CType(99, DorvadexStringTypeEnum)))
  End Sub

  <Fact>
  Public Sub HexEncodesTwoDigitsACharacterAndDecodesUpToTheFirstNonHexPair()
    ' 'A', 'B' and Chr(10) are 41, 42 and 0A in hex: each character takes two uppercase digits,
    ' with a leading zero where needed.
    Assert.Equal("41420A", DorvadexStringHEX("AB" & Chr(10)))
    Assert.Equal("AB" & Chr(10), DorvadexStringHEX("41420A", True))
    ' Decoding stops at the pair "ZZ", so the valid pair "43" after it is dropped and only "AB"
    ' comes back.
    Assert.Equal("AB", DorvadexStringHEX("4142ZZ43", True))
  End Sub

  <Fact>
  Public Sub CreateMakesAFileThatOpensOnlyWithThePasswordOfItsName()
    Dim lFile As String = Path.Combine(mFolder, "archive.vdb")
    Assert.True(VistaDbCreate(lFile))
    Assert.True(File.Exists(lFile))
    ' The copy keeps the password hash of archive.vdb in user_version. The stub's Open checks that
    ' hash against the password the new name asks for, so opening the copy fails.
    File.Copy(lFile, Path.Combine(mFolder, "bpsystem.vdb"))
    Assert.False(VistaDbExecute("Select 1", Path.Combine(mFolder, "bpsystem.vdb"), False))
    Assert.True(VistaDbExecute("Select 1", lFile, False))
  End Sub

  <Fact>
  Public Sub ConnectGivesTheFileAndItsPassword()
    Dim lFile As String = Path.Combine(mFolder, "archive.vdb")
    ' A plain DbConnectionStringBuilder parses the text, so the test checks the keys themselves
    ' and not the stub's properties. Pooling must be the exact string "True".
    Dim lSettings As New System.Data.Common.DbConnectionStringBuilder With {.ConnectionString = VistaDbConnect(lFile)}
    Assert.Equal(lFile, lSettings("Data Source"))
    Assert.Equal(DorvadexStringGET(DorvadexStringTypeEnum.VDBDatabase, lFile), lSettings("Password"))
    Assert.Equal("True", lSettings("Pooling"))
  End Sub

  <Fact>
  Public Sub OpenChecksDatabasesWithAndWithoutPassword()
    For Each lName As String In {"archive.vdb", "bplicenze.vdb", "bpsystem.vdb"}
      Assert.True(VistaDbCreate(Path.Combine(mFolder, lName)))
      Assert.True(VistaDbOpen(Path.Combine(mFolder, lName)))
    Next
  End Sub

  <Fact>
  Public Sub ExecuteCountsRowsAndKeepsTheErrorUntilTheNextCall()
    Dim lFile As String = NewSetupDatabase("archive.vdb")
    ' SetupGUID and SetupDATE are two different items, so the table ends up with two rows and the
    ' update below touches both.
    DorvadexSetupVdb_write(DorvadexSetupVdbItemsEnum.SetupGUID, "a", lFile)
    DorvadexSetupVdb_write(DorvadexSetupVdbItemsEnum.SetupDATE, "b", lFile)
    Assert.True(VistaDbExecute("Update [Setup] Set ItemValue = ItemValue", lFile))
    Assert.Equal(2, VistaDbExecuteRecordsAffected)

    Assert.False(VistaDbExecute("Update [Missing] Set ItemValue = ItemValue", lFile, False))
    ' After a failed call, the error text names the missing table and the affected count goes back
    ' to 0.
    Assert.Contains("Missing", VistaDbExecuteErrorText)
    Assert.Equal(0, VistaDbExecuteRecordsAffected)

    Assert.True(VistaDbExecute("Delete From [Setup]", lFile, False))
    ' A successful call clears the error left by the previous one. The delete removes both rows
    ' written above.
    Assert.Equal("", VistaDbExecuteErrorText)
    Assert.Equal(2, VistaDbExecuteRecordsAffected)
  End Sub

  <Fact>
  Public Sub ReadConvertsTheFirstValue()
    Dim lFile As String = NewSetupDatabase("archive.vdb")
    ' On an empty table, AsInteger is expected to give 0.
    Assert.Equal(0, VistaDbRead(SelectValue, lFile, DbValueConvertAsEnum.AsInteger))
    ' Each row holds the stored text, the conversion and the expected result. AsString trims
    ' trailing spaces and turns "True" and "falso" into "1" and "0". AsDate turns a year-month-day
    ' text into day/month/year. NoConvert keeps the spaces.
    Dim lCases As Object(,) = {
      {"42", DbValueConvertAsEnum.AsInteger, 42},
      {"12.50", DbValueConvertAsEnum.AsDecimal, 12.5D},
      {"ab  ", DbValueConvertAsEnum.AsString, "ab"},
      {"True", DbValueConvertAsEnum.AsString, "1"},
      {"falso", DbValueConvertAsEnum.AsString, "0"},
      {"2026-12-15", DbValueConvertAsEnum.AsDate, "15/12/2026"},
      {"SI", DbValueConvertAsEnum.AsBoolean, True},
      {"yes", DbValueConvertAsEnum.AsBoolean, True},
      {"no", DbValueConvertAsEnum.AsBoolean, False},
      {"ab  ", DbValueConvertAsEnum.NoConvert, "ab  "}}
    For lIDX As Integer = 0 To lCases.GetUpperBound(0)
      ' Every case writes the same item, so the table holds a single row and the first value read
      ' is always the current case.
      DorvadexSetupVdb_write(DorvadexSetupVdbItemsEnum.SetupDATE, lCases(lIDX, 0), lFile)
      Assert.Equal(lCases(lIDX, 2), VistaDbRead(SelectValue, lFile, lCases(lIDX, 1)))
    Next
  End Sub

  <Fact>
  Public Sub ReaderOpensOnRowsAndOnEmptyOnlyWhenAsked()
    Dim lFile As String = NewSetupDatabase("archive.vdb")
    Dim lReader As VistaDB.Provider.VistaDBDataReader = Nothing
    ' With no rows and no fourth argument, the open reports False. The close after it must still
    ' be harmless.
    Assert.False(VistaDbReaderOpen(lReader, SelectValue, lFile))
    VistaDbReaderClose(lReader)
    ' Passing True opens the reader even on an empty table, and then the first Read gives False.
    Assert.True(VistaDbReaderOpen(lReader, SelectValue, lFile, True))
    Assert.False(lReader.Read())
    VistaDbReaderClose(lReader)

    DorvadexSetupVdb_write(DorvadexSetupVdbItemsEnum.SetupDATE, "uno", lFile)
    Assert.True(VistaDbReaderOpen(lReader, SelectValue, lFile))
    Assert.True(lReader.Read())
    Assert.Equal("uno", lReader(0))
    VistaDbReaderClose(lReader)
    ' The close sets the caller's variable to Nothing, and a second close on Nothing must not
    ' throw.
    Assert.Null(lReader)
    VistaDbReaderClose(lReader)
  End Sub

  <Fact>
  Public Sub ImageGivesTheStoredPictureResizedOnlyWithBothSizes()
    Dim lFile As String = Path.Combine(mFolder, "archive.vdb")
    Assert.True(VistaDbCreate(lFile))
    Assert.True(VistaDbExecute("Create Table Pictures (Picture BLOB)", lFile, False))
    Const SelectPicture As String = "Select Picture From Pictures"
    ' With no rows, the function is expected to give Nothing instead of an image.
    Assert.Null(VistaDbImage(SelectPicture, lFile))

    Dim lPicture As New MemoryStream
    Using lBitmap As New System.Drawing.Bitmap(20, 10)
      lBitmap.Save(lPicture, System.Drawing.Imaging.ImageFormat.Png)
    End Using
    ' A raw SQLite connection skips the stub's password check. The PNG bytes go in as a bound
    ' parameter, so they are stored as a BLOB.
    Using lConnection As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & lFile & ";Pooling=False")
      lConnection.Open()
      Using lCommand As New Microsoft.Data.Sqlite.SqliteCommand("Insert Into Pictures (Picture) Values (@picture)", lConnection)
        lCommand.Parameters.AddWithValue("@picture", lPicture.ToArray())
        lCommand.ExecuteNonQuery()
      End Using
    End Using

    Assert.Equal(New System.Drawing.Size(20, 10), VistaDbImage(SelectPicture, lFile).Size)
    ' A size of 0 on either side leaves the picture at its stored 20 by 10.
    Assert.Equal(New System.Drawing.Size(20, 10), VistaDbImage(SelectPicture, lFile, 5, 0).Size)
    ' With both sizes given, the result is exactly 5 by 7, so the aspect ratio is not kept.
    Assert.Equal(New System.Drawing.Size(5, 7), VistaDbImage(SelectPicture, lFile, 5, 7).Size)
  End Sub

  <Fact>
  Public Sub StreamGivesUtf8BytesOrNothingForAnEmptyValue()
    Dim lFile As String = NewSetupDatabase("archive.vdb")
    DorvadexSetupVdb_write(DorvadexSetupVdbItemsEnum.SetupDATE, "città", lFile)
    ' The "à" becomes two bytes in UTF-8, so 6 bytes come back for 5 characters. A single-byte
    ' encoding would fail this check.
    Assert.Equal(System.Text.Encoding.UTF8.GetBytes("città"), VistaDbStream(SelectValue, lFile).ToArray())
    DorvadexSetupVdb_write(DorvadexSetupVdbItemsEnum.SetupDATE, "", lFile)
    Assert.Null(VistaDbStream(SelectValue, lFile))
  End Sub

  <Fact>
  Public Sub ShrinkPacksTheFileAndKeepsItsData()
    Dim lFile As String = NewSetupDatabase("archive.vdb")
    DorvadexSetupVdb_write(DorvadexSetupVdbItemsEnum.SetupDATE, New String("x"c, 200000), lFile)
    ' Overwriting the 200000-character value leaves free pages in the file. The VACUUM that the
    ' stub's PackDatabase runs can then release them.
    DorvadexSetupVdb_write(DorvadexSetupVdbItemsEnum.SetupDATE, "kept", lFile)
    Dim lBefore As Long = New FileInfo(lFile).Length
    VistaDbShrink(lFile, False)
    Assert.True(New FileInfo(lFile).Length < lBefore)
    Assert.Equal("kept", DorvadexSetupVdb_read(DorvadexSetupVdbItemsEnum.SetupDATE, lFile))
  End Sub

  <Fact>
  Public Sub TableFieldsListsColumnsInOrderAndNothingForAnUnknownTable()
    Dim lFile As String = NewSetupDatabase("archive.vdb")
    Assert.True(VistaDbExecute("Create Table Other (Zeta INT, Alpha TEXT)", lFile, False))
    Assert.Equal("[ItemID][ItemValue]", VistaDbTableFields("Setup", lFile))
    ' Zeta comes back before Alpha, so columns follow the order of the table definition and not
    ' alphabetical order.
    Assert.Equal("[Zeta][Alpha]", VistaDbTableFields("Other", lFile))
    ' A table that is not in the schema view gives an empty string.
    Assert.Equal("", VistaDbTableFields("Missing", lFile))
  End Sub

  <Fact>
  Public Sub SetupWritesInsertThenUpdateAndReadsBack()
    Dim lFile As String = NewSetupDatabase("archive.vdb")
    ' The apostrophe checks that a value containing a single quote is stored and read back
    ' unchanged.
    DorvadexSetupVdb_write(DorvadexSetupVdbItemsEnum.LastDate, "l'uno", lFile)
    Assert.Equal("l'uno", DorvadexSetupVdb_read(DorvadexSetupVdbItemsEnum.LastDate, lFile))
    DorvadexSetupVdb_write(DorvadexSetupVdbItemsEnum.LastDate, "due", lFile)
    Assert.Equal("due", DorvadexSetupVdb_read(DorvadexSetupVdbItemsEnum.LastDate, lFile))
    ' A count of 1 shows that the second write updated the row instead of adding a new one.
    Assert.Equal(1, VistaDbRead("Select Count(*) From [Setup]", lFile, DbValueConvertAsEnum.AsInteger))
    ' The stub opens files in ReadWrite mode without creating them, so this open fails. The read
    ' is expected to give "" instead of throwing.
    Assert.Equal("", DorvadexSetupVdb_read(DorvadexSetupVdbItemsEnum.LastDate, Path.Combine(mFolder, "missing.vdb")))
  End Sub

End Class
