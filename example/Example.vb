' Creates example.vdb with its [Setup] table in the folder given (else a new temporary one), writes
' today's date as SetupDATE and prints it back with the columns of [Setup].
Module Example
  Sub Main(ByVal args As String())
    Dim lFolder As String = If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")))
    Directory.CreateDirectory(lFolder)
    Dim lFile As String = Path.Combine(lFolder, "example.vdb")
    If BpStrings.VistaDbCreate(lFile) AndAlso
       BpStrings.VistaDbExecute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Setup.sql")), lFile) Then
      BpStrings.DorvadexSetupVdb_write(BpStrings.DorvadexSetupVdbItemsEnum.SetupDATE, Today.ToString("dd/MM/yyyy"), lFile)
      Console.WriteLine(BpStrings.DorvadexSetupVdb_read(BpStrings.DorvadexSetupVdbItemsEnum.SetupDATE, lFile))
      Console.WriteLine(BpStrings.VistaDbTableFields("Setup", lFile))
    End If
  End Sub
End Module
