' Supplies fixed application strings, a per-file database password, a hex encoder and decoder, and
' shared helpers that run SQL against VistaDB database files. Every database helper gets its
' connection string from VistaDbConnect, which asks hidden_StringGET for the password that matches
' the file name. Each call then opens its own pooled connection, runs one command and closes the
' connection again. Scalar results go through CvAs, whose tolerant converters catch their own
' errors and fall back to defaults. Errors appear in a message box through VistaDbMessage, except
' in VistaDbExecute with pbShowError False, which stores the error text in a shared field. Option
' Strict Off is needed for the implicit conversions from Object results to String, Integer and
' Byte arrays.
Option Strict Off

Imports VistaDB.Provider
Imports System.IO
Imports System.Text
Imports System.Drawing

''' <summary>
''' All members are Shared, so there is no instance state; the three shared fields below hold the
''' only state, and later calls overwrite it.
''' </summary>
Public Class BpStrings

  ''' <summary>
  ''' Kinds of string that hidden_StringGET resolves; VDBDatabase is the only kind that looks at the
  ''' file name argument.
  ''' </summary>
  Public Enum DorvadexStringTypeEnum
    AppLoginLinksPassword
    AppGUID
    SystemGUID
    SystemReserved
    VDBDatabase
  End Enum

  ''' <summary>
  ''' The explicit values are the ItemID keys of rows in the Setup table, so changing a number makes
  ''' reads and writes use a different row.
  ''' </summary>
  Public Enum DorvadexSetupVdbItemsEnum
    SetupGUID = 101
    SetupDATE = 103
    WebDate = 300
    LastDate = 301
  End Enum

  'Conversioni  
  Public Shared VistaDbCurThousandSep As String = "."
  ''' <summary>
  ''' Set to 0 when VistaDbExecute starts, then to the count that ExecuteNonQuery returns; because
  ''' it is shared, it reflects only the most recent call.
  ''' </summary>
  Public Shared VistaDbExecuteRecordsAffected As Integer = 0
  ''' <summary>
  ''' Cleared when each VistaDbExecute starts; it gets a message only when that call fails with
  ''' pbShowError False.
  ''' </summary>
  Public Shared VistaDbExecuteErrorText As String = ""

  ''' <summary>
  ''' Target type for CvAs; with NoConvert, VistaDbRead returns the raw scalar, which is Nothing
  ''' when the query returns no rows.
  ''' </summary>
  Public Enum DbValueConvertAsEnum
    NoConvert = -1
    AsString = 1
    AsInteger = 2
    AsDecimal = 3
    AsDouble = 4
    AsDate = 5
    AsBoolean = 6
    AsObject = 7
  End Enum

#Region "STRINGS"

  ''' <summary>
  ''' Public entry point that passes straight through to hidden_StringGET; the file argument matters
  ''' only for the VDBDatabase kind.
  ''' </summary>
  Public Shared Function DorvadexStringGET(ByVal peStringType As BpStrings.DorvadexStringTypeEnum _
                                   , Optional ByVal psVDBDatabaseFile As String = "") As String
    Return hidden_StringGET(peStringType, psVDBDatabaseFile)
  End Function

  ''' <summary>
  ''' Public entry point to hidden_StringHEX; pbDecode False encodes text to hex and True decodes it
  ''' back.
  ''' </summary>
  Public Shared Function DorvadexStringHEX(ByVal psText As String _
                                   , Optional ByVal pbDecode As Boolean = False) As String
    Return hidden_StringHEX(psText, pbDecode)
  End Function

  ''' <summary>
  ''' Returns a fixed string for each kind, and an empty string for any kind without a case.
  ''' </summary>
  Private Shared Function hidden_StringGET(ByVal peStringType As BpStrings.DorvadexStringTypeEnum _
                                   , Optional ByVal psFileVDB As String = "") As String

    Dim lReturn As String = ""

    Select Case peStringType

      'DATI Applicazione
      '-----------------------------------------------------------------------------------------------
      Case BpStrings.DorvadexStringTypeEnum.AppLoginLinksPassword
        'LINKS - Accessi al programma - Password
        lReturn = "YOUR_APP_LOGIN_PASSWORD"

      Case BpStrings.DorvadexStringTypeEnum.AppGUID
        'Applicazione - IDentificativo Univoco
        lReturn = "{CC13F5C5-A49E-4CE6-B679-89A4765A617D}"

      Case BpStrings.DorvadexStringTypeEnum.SystemGUID
        'Strumento - IDentificativo Univoco
        lReturn = "{DA43ED06-946D-4426-B6D5-C6DAC37C19A6}"

      Case BpStrings.DorvadexStringTypeEnum.SystemReserved
        'Strumento - Password generica
        lReturn = "YOUR_SYSTEM_RESERVED_PASSWORD"

      ' Only the file name part is compared, in lower case, so a path such as
      ' "C:\Data\BPSystem.VDB" matches "bpsystem.vdb". Files whose names start with "bplicen" keep
      ' the empty result, so VistaDbCreate leaves out the PASSWORD clause and VistaDbShrink passes
      ' Nothing.
      Case BpStrings.DorvadexStringTypeEnum.VDBDatabase
        Dim lFileName As String = My.Computer.FileSystem.GetName(psFileVDB).ToLower
        'Database licenze: nessuna password
        If Not lFileName.StartsWith("bplicen") Then
          If lFileName = "bpsystem.vdb" Then
            lReturn = "YOUR_SYSTEM_DB_PASSWORD"
          Else
            lReturn = "YOUR_DB_PASSWORD"
          End If
        End If

      Case Else
        'Niente
    End Select

    Return lReturn

  End Function

  ''' <summary>
  ''' Encodes each character as two hex digits of its Asc code, or decodes such pairs back. Any
  ''' exception stops the loop, and the text built up to that point is returned.
  ''' </summary>
  Private Shared Function hidden_StringHEX(ByVal psText As String _
                                   , Optional ByVal pbDecode As Boolean = False) As String

    Dim lEncoded As String = ""
    Dim lDecoded As String = ""

    Try

      If pbDecode = True Then

        ' Reads the input two characters at a time from position 1; "4162" gives "A" (&H41 = 65)
        ' then "b" (&H62 = 98). On odd-length input, the last pair holds a single digit.
        For lIDX As Integer = 1 To Len(psText) Step 2
          lEncoded = Mid$(psText, lIDX, 2)
          lDecoded = lDecoded & Chr(CInt("&H" & lEncoded))
        Next

      Else

        For lIDX As Integer = 1 To Len(psText)
          lEncoded = Hex(Asc(Mid$(psText, lIDX, 1)))
          ' Hex drops leading zeros, so Chr(10) gives "A"; padding it to "0A" keeps two digits per
          ' character, which the decoder's pair stepping depends on.
          If Len(lEncoded) = 1 Then
            lEncoded = "0" & lEncoded
          End If
          lDecoded = lDecoded & lEncoded
        Next

      End If

    Catch ex As Exception
      'NOP
    End Try

    Return lDecoded

  End Function

  ''' <summary>
  ''' Reads the ItemValue of one Setup row, using the enum's numeric value as the key, so SetupDATE
  ''' queries ItemID = 103.
  ''' </summary>
  Private Shared Function hidden_SetupVdb_read(ByVal peItem As DorvadexSetupVdbItemsEnum, ByVal psSetupVDB As String) As String

    Dim lKeyValue As String = ""
    Dim lSql As String = ""
    Dim lValue As String = ""

    ' When the file does not exist, the result is "" and the database is not touched, so no error
    ' box appears. A missing row or NULL value also gives "" through CvStr.
    If My.Computer.FileSystem.FileExists(psSetupVDB) = True Then
      lKeyValue = CInt(peItem).ToString
      lSql = "Select ItemValue From [Setup] Where ItemID = " & lKeyValue
      lValue = VistaDbRead(lSql, psSetupVDB, BpStrings.DbValueConvertAsEnum.AsString)
    End If

    'ritorno
    Return lValue

  End Function

  ''' <summary>
  ''' Inserts or updates one Setup row. Unlike the read, it does not first check that the file
  ''' exists, so a missing file brings up error messages from VistaDbRead and VistaDbExecute.
  ''' </summary>
  Private Shared Sub hidden_SetupVdb_write(ByVal peItem As DorvadexSetupVdbItemsEnum, ByVal psValue As String, ByVal psSetupVDB As String)

    Dim lKeyValue As String = CInt(peItem).ToString
    ' Single quotes are doubled because the value goes inside a SQL string literal, so l'anno is
    ' written as l''anno.
    Dim lText As String = Replace(psValue, "'", "''")
    Dim lSql As String = "Select ItemID From [Setup] Where ItemID = " & lKeyValue

    ' A missing row makes ExecuteScalar return Nothing, which CvInt turns into 0. This works as a
    ' "not found" test only because every ItemID in the enum is nonzero.
    Dim lKeyCheck As Integer = VistaDbRead(lSql, psSetupVDB, BpStrings.DbValueConvertAsEnum.AsInteger)

    If lKeyCheck = 0 Then
      lSql = "Insert [Setup](ItemID, ItemValue) VALUES(" & lKeyValue & ",'" & lText & "')"
    Else
      lSql = "Update [Setup] Set ItemValue = '" & lText & "' Where ItemID = " & lKeyValue
    End If

    ' pbShowError True means a failed insert or update shows a message box instead of filling
    ' VistaDbExecuteErrorText.
    VistaDbExecute(lSql, psSetupVDB, True)

  End Sub

  ''' <summary>
  ''' Public wrappers over the private Setup read and write, with the same arguments.
  ''' </summary>
  Public Shared Sub DorvadexSetupVdb_write(ByVal peItem As BpStrings.DorvadexSetupVdbItemsEnum, ByVal psValue As String, ByVal psSetupVDB As String)
    Call hidden_SetupVdb_write(peItem, psValue, psSetupVDB)
  End Sub
  Public Shared Function DorvadexSetupVdb_read(ByVal peItem As BpStrings.DorvadexSetupVdbItemsEnum, ByVal psSetupVDB As String) As String
    Return hidden_SetupVdb_read(peItem, psSetupVDB)
  End Function

#End Region

  '************************************************************************************************************************************************************************
  'Funzioni Database VistaDB STANDARD
  ' - https://www.vistadb.net/help/Frame.htm?vistadb_dataproviders_in_net.htm
  '************************************************************************************************************************************************************************
  Public Shared Function VistaDbCreate(ByVal psDatabaseFile As String) As Boolean

    ' Stays True unless the CREATE DATABASE command throws.
    Dim lReturn As Boolean = True
    Dim lPassword As String = DorvadexStringGET(BpStrings.DorvadexStringTypeEnum.VDBDatabase, psDatabaseFile) 'Pw Creazione
    ' The path's single quotes are doubled for the SQL literal. The PASSWORD clause is added only
    ' when hidden_StringGET returns a non-empty password for this file name.
    Dim lSQL As String = "CREATE DATABASE '" & Replace(psDatabaseFile, "'", "''") & "'" _
                & IIf(Len(lPassword) <> 0, ", PASSWORD '" & lPassword & "'", "") _
                & ", PAGE SIZE 1, CASE SENSITIVE FALSE;"

    ' The connection is neither given a connection string nor opened; the CREATE DATABASE command
    ' runs through it as it is.
    Using lConnection As New VistaDBConnection
      Using lCommand As New VistaDBCommand
        Try
          lCommand.Connection = lConnection
          lCommand.CommandText = lSQL
          lCommand.ExecuteNonQuery()
        Catch ex As Exception
          lReturn = False
          Call VistaDbMessage("VistaDbCreate", MsgBoxStyle.Exclamation, ex.Message)
        Finally
          lCommand.Dispose()
          lConnection.Close()
        End Try
      End Using
    End Using

    Return lReturn

  End Function

  ''' <summary>
  ''' Builds the connection string that every helper uses. Pooling plus the non-exclusive read-write
  ''' mode lets repeated calls on the same file reuse connections and share the file with other
  ''' connections.
  ''' </summary>
  Public Shared Function VistaDbConnect(ByVal psDatabaseFile As String) As String
    Dim lPassword As String = DorvadexStringGET(BpStrings.DorvadexStringTypeEnum.VDBDatabase, psDatabaseFile) 'Pw Connessione al database
    Dim lConnectString As VistaDBConnectionStringBuilder = New VistaDBConnectionStringBuilder With {
      .Pooling = True,
      .DataSource = psDatabaseFile,
      .OpenMode = VistaDB.VistaDBDatabaseOpenMode.NonexclusiveReadWrite,
      .Password = lPassword
    }
    Return lConnectString.ConnectionString
  End Function

  ''' <summary>
  ''' Checks that the file can be opened and queried by running "Select 1". Returns False after
  ''' showing the error when either step fails.
  ''' </summary>
  Public Shared Function VistaDbOpen(ByVal psDatabaseFile As String) As Boolean

    Dim lConnectString As String = VistaDbConnect(psDatabaseFile)
    Dim lReturn As Boolean = True
    Dim lCommand As VistaDB.Provider.VistaDBCommand = Nothing

    Using lConnection As New VistaDBConnection(lConnectString)
      Try
        lConnection.Open()
        lCommand = New VistaDBCommand("Select 1", lConnection)
        lCommand.ExecuteScalar()
      Catch ex As Exception
        lReturn = False
        Call VistaDbMessage("VistaDbOpen", MsgBoxStyle.Exclamation, ex.Message)
      Finally
        If IsNothing(lCommand) = False Then
          lCommand.Dispose()
          lCommand = Nothing
        End If
        lConnection.Close()
      End Try
    End Using

    Return lReturn

  End Function

  ''' <summary>
  ''' Runs a statement that returns no rows. The return value reports success, and the affected row
  ''' count goes into VistaDbExecuteRecordsAffected.
  ''' </summary>
  Public Shared Function VistaDbExecute(ByVal psSql As String, ByVal psDatabaseFile As String _
                                   , Optional pbShowError As Boolean = True) As Boolean
    Dim lConnectString As String = VistaDbConnect(psDatabaseFile)
    Dim lCommand As VistaDB.Provider.VistaDBCommand

    Dim lReturn As Boolean = True

    ' Both shared fields are reset before connecting, so a failure does not leave values from an
    ' earlier call in place.
    BpStrings.VistaDbExecuteRecordsAffected = 0
    BpStrings.VistaDbExecuteErrorText = ""
    lCommand = Nothing

    Using lConnection As New VistaDBConnection(lConnectString)
      Try
        lConnection.Open()
        lCommand = New VistaDBCommand(psSql, lConnection)
        lCommand.CommandTimeout = 0 '<---没有超时限制
        BpStrings.VistaDbExecuteRecordsAffected = lCommand.ExecuteNonQuery
      Catch ex As Exception
        lReturn = False
        ' With pbShowError False, no box appears and the caller must read VistaDbExecuteErrorText.
        If pbShowError = True Then
          Call VistaDbMessage("VistaDbExecute", MsgBoxStyle.Exclamation, ex.Message)
        Else
          BpStrings.VistaDbExecuteErrorText = ex.Message
        End If
      Finally
        If IsNothing(lCommand) = False Then
          lCommand.Dispose()
          lCommand = Nothing
        End If
        lConnection.Close()
      End Try
    End Using

    Return lReturn

  End Function

  ''' <summary>
  ''' Returns the first column of the first row, converted as requested. On any error it shows a
  ''' message and returns Nothing, which becomes 0 or "" when assigned to Integer or String.
  ''' </summary>
  Public Shared Function VistaDbRead(ByVal psSql As String, ByVal psDatabaseFile As String _
                                     , ByVal peDbValueAs As BpStrings.DbValueConvertAsEnum) As Object
    Dim lConnectString As String = VistaDbConnect(psDatabaseFile)
    Dim lCommand As VistaDB.Provider.VistaDBCommand

    Dim lReturn As Object
    lReturn = Nothing
    lCommand = Nothing

    Using lConnection As New VistaDBConnection(lConnectString)
      Try
        lConnection.Open()
        lCommand = New VistaDBCommand(psSql, lConnection)
        lReturn = lCommand.ExecuteScalar
        ' When there are no rows, ExecuteScalar gives Nothing, so a converted read returns "" or 0
        ' rather than Nothing.
        If peDbValueAs <> BpStrings.DbValueConvertAsEnum.NoConvert Then
          lReturn = CvAs(lReturn, peDbValueAs)
        End If
      Catch ex As Exception
        Call VistaDbMessage("VistaDbRead", MsgBoxStyle.Exclamation, ex.Message)
      Finally
        If IsNothing(lCommand) = False Then
          lCommand.Dispose()
          lCommand = Nothing
        End If
        lConnection.Close()
      End Try
    End Using

    Return lReturn

  End Function

  ''' <summary>
  ''' Opens a reader that the caller must release with VistaDbReaderClose. CloseConnection ties the
  ''' connection to the reader, so closing the reader closes the connection. The result is HasRows,
  ''' or True for any successful query when pbIfEmptyReturn is True. The reader can be open even
  ''' when the result is False.
  ''' </summary>
  Public Shared Function VistaDbReaderOpen(ByRef poReaderReturn As VistaDBDataReader, ByVal psSql As String, ByVal psDatabaseFile As String, Optional pbIfEmptyReturn As Boolean = False) As Boolean
    Dim lConnectString As String = VistaDbConnect(psDatabaseFile)
    Dim lReturn As Boolean = True
    Dim lConnection As VistaDBConnection = Nothing
    If lReturn = True Then
      Try
        lConnection = New VistaDBConnection(lConnectString)
        lConnection.Open()
        Dim lCommand = New VistaDBCommand(psSql, lConnection)
        poReaderReturn = lCommand.ExecuteReader(CommandBehavior.CloseConnection)
        If pbIfEmptyReturn = False Then
          lReturn = poReaderReturn.HasRows
        End If
      Catch ex As Exception
        lReturn = False
        ' Here no reader owns the connection yet, so it has to be closed directly.
        If IsNothing(lConnection) = False Then
          lConnection.Close()
        End If
        Call VistaDbMessage("VistaDbReaderOpen", MsgBoxStyle.Exclamation, ex.Message)
      End Try
    End If
    Return lReturn
  End Function

  ''' <summary>
  ''' Closes the reader, which also closes its connection, and sets the caller's variable to Nothing
  ''' through ByRef. It does nothing when given Nothing.
  ''' </summary>
  Public Shared Sub VistaDbReaderClose(ByRef poReader As VistaDBDataReader)
    If IsNothing(poReader) = False Then
      If poReader.IsClosed = False Then
        poReader.Close()
      End If
      poReader = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Loads image bytes from the first column of the first row. It returns Nothing for a missing
  ''' row, a NULL value or any error.
  ''' </summary>
  Public Shared Function VistaDbImage(ByVal psSql As String _
                                      , ByVal psDatabaseFile As String _
                                      , Optional ByVal piWidth As Integer = 0 _
                                      , Optional ByVal piHeight As Integer = 0) As Drawing.Image
    Dim lConnectString As String = VistaDbConnect(psDatabaseFile)
    Dim lImage As Bitmap = Nothing

    Dim lCommand As VistaDB.Provider.VistaDBCommand = Nothing
    Dim lBinary As Object = Nothing

    Using lConnection As New VistaDB.Provider.VistaDBConnection(lConnectString)
      Try
        lConnection.Open()
        lCommand = New VistaDB.Provider.VistaDBCommand(psSql, lConnection)
        lBinary = lCommand.ExecuteScalar
        If IsNothing(lBinary) = False AndAlso IsDBNull(lBinary) = False Then
          ' This implicit cast needs the value to be a byte array; any other type throws, and the
          ' Catch handles it.
          Dim lBuffer As Byte() = lBinary
          Using lStream As MemoryStream = New MemoryStream(lBuffer, False)
            Using lImgStream As Image = Image.FromStream(lStream)
              ' Resizing happens only when both sizes are positive; a width of 0 keeps the stored
              ' size. A new Bitmap is always made, because an Image from FromStream needs its
              ' stream to stay open, and the Using block disposes of that stream.
              If (piWidth > 0) AndAlso (piHeight > 0) Then
                lImage = New Bitmap(lImgStream, piWidth, piHeight)
              Else
                lImage = New Bitmap(lImgStream)
              End If
            End Using
          End Using
        End If
      Catch ex As Exception
        lImage = Nothing
        Call VistaDbMessage("VistaDbImage", MsgBoxStyle.Exclamation, ex.Message)
      Finally
        If IsNothing(lCommand) = False Then
          lCommand.Dispose()
          lCommand = Nothing
        End If
        lConnection.Close()
      End Try
    End Using

    Return lImage

  End Function

  ''' <summary>
  ''' Returns the scalar text as a MemoryStream of UTF-8 bytes. It returns Nothing for a NULL value,
  ''' an empty string, no rows or an error.
  ''' </summary>
  Public Shared Function VistaDbStream(ByVal psSql As String, ByVal psDatabaseFile As String) As System.IO.MemoryStream

    Dim lConnectString As String = VistaDbConnect(psDatabaseFile)
    Dim lBuffer As String = ""
    Dim lStream As MemoryStream = Nothing

    Dim lCommand As VistaDB.Provider.VistaDBCommand = Nothing

    Using lConnection As New VistaDB.Provider.VistaDBConnection(lConnectString)
      Try
        lConnection.Open()
        lCommand = New VistaDB.Provider.VistaDBCommand(psSql, lConnection)
        Dim lValue As Object = lCommand.ExecuteScalar
        ' With no rows, lValue is Nothing rather than DBNull, so lBuffer becomes Nothing and Len
        ' gives 0, which skips the stream.
        If IsDBNull(lValue) = False Then
          lBuffer = lValue
        End If
        If Len(lBuffer) Then
          lStream = New MemoryStream(ASCIIEncoding.UTF8.GetBytes(lBuffer))
        End If
      Catch ex As Exception
        Call VistaDbMessage("VistaDbStream", MsgBoxStyle.Exclamation, ex.Message)
      Finally
        If IsNothing(lCommand) = False Then
          lCommand.Dispose()
          lCommand = Nothing
        End If
        lConnection.Close()
      End Try
    End Using

    Return lStream

  End Function

  ''' <summary>
  ''' Packs the database file, optionally with a confirmation box and a size report before and
  ''' after. Sizes are in KB rounded to two places, so 1,536,000 bytes shows as 1500.
  ''' </summary>
  Public Shared Sub VistaDbShrink(psDatabaseFile As String, ByVal pbShowMessageDialog As Boolean)
    Dim lDimBefore As Decimal
    Dim lDimAfter As Decimal
    Dim lMsg As String = ""
    Dim lConfirm As Boolean = True
    Dim lPassword As String = DorvadexStringGET(BpStrings.DorvadexStringTypeEnum.VDBDatabase, psDatabaseFile)
    ' An empty password, as for the "bplicen" files, is passed to PackDatabase as Nothing instead
    ' of "".
    If Len(lPassword) = 0 Then
      lPassword = Nothing
    End If

    Try
      lDimBefore = Math.Round(CDec(My.Computer.FileSystem.GetFileInfo(psDatabaseFile).Length) / 1024, 2)
    Catch ex As Exception
      lConfirm = False
      Call VistaDbMessage("Accesso al file non riuscito", MsgBoxStyle.Exclamation, ex.Message)
    End Try

    If lConfirm = True Then
      If pbShowMessageDialog = True Then
        lMsg = "Compatto il database " & psDatabaseFile & " (dimensione attuale: " & lDimBefore.ToString & " KB). Attendere il messaggio di fine compattamento prima di compiere qualsiasi altra operazione."
        ' Cancel clears lConfirm, so neither the pack nor the final message runs. Without the
        ' dialog, the pack starts straight away.
        If VistaDbMessage("Conferma", MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, lMsg) = MsgBoxResult.Cancel Then
          lConfirm = False
        End If
      End If

    End If

    If lConfirm = True Then
      Try
        ' Pooled connections from VistaDbConnect stay alive after Close, so the pools are cleared
        ' to release them before the pack.
        VistaDB.Provider.VistaDBConnection.ClearAllPools()
        VistaDB.DDA.VistaDBEngine.Connections.OpenDDA().PackDatabase(psDatabaseFile, lPassword, False, Nothing)
      Catch ex As Exception
        lConfirm = False
        Call VistaDbMessage("Anomalia", MsgBoxStyle.Exclamation, ex.Message)
      End Try
    End If

    If lConfirm = True Then
      If pbShowMessageDialog = True Then
        lDimAfter = Math.Round(CDec(My.Computer.FileSystem.GetFileInfo(psDatabaseFile).Length) / 1024, 2)
        lMsg = "Il database è stato compattato." _
               & vbCrLf & "Dimensione precedente: " & lDimBefore.ToString & " KB" _
               & vbCrLf & "Dimensione attuale: " & lDimAfter.ToString & " KB"
        Call VistaDbMessage("Compattamento terminato", MsgBoxStyle.Information, lMsg)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Returns the column names of a table as one string with each name in brackets and no separator,
  ''' such as "[ID][Name]". It first finds the table's objectid among schema rows with typeid 1,
  ''' then lists schema rows with typeid 3 that refer to that id.
  ''' </summary>
  Public Shared Function VistaDbTableFields(ByVal psTableName As String, ByVal psDatabaseFile As String) As String

    Dim lReturn As String

    Dim lSql As String = "select top 1 objectid from [database schema] Where typeid = 1 And name = '" & Replace(psTableName, "'", "''") & "'"
    ' An unknown table gives objectid 0, so the second query looks for foreignReference = 0.
    Dim lObjectID As Integer = VistaDbRead(lSql, psDatabaseFile, BpStrings.DbValueConvertAsEnum.AsInteger)

    Dim lColName As String

    'NOME COLONNA
    Dim lBuilder As New StringBuilder

    lSql = "select name" _
         & " from [database schema]" _
         & " Where typeid = 3" _
         & " and foreignReference = " & lObjectID.ToString

    Dim lDbReader As VistaDBDataReader = Nothing

    ' With the default pbIfEmptyReturn, a table with no columns returns False and the result stays
    ' "". The reader is still closed afterwards in every case.
    If VistaDbReaderOpen(lDbReader, lSql, psDatabaseFile) = True Then

      While lDbReader.Read()
        lColName = CvAs(lDbReader(0), BpStrings.DbValueConvertAsEnum.AsString)
        lColName = Trim(lColName)

        lBuilder.Append("[")
        lBuilder.Append(lColName)
        lBuilder.Append("]")
      End While

    End If

    Call VistaDbReaderClose(lDbReader)

    'LISTA FIELDS
    lReturn = lBuilder.ToString

    Return lReturn

  End Function

  ''' <summary>
  ''' AsDouble goes through CvDec and so returns a Decimal, and AsDate returns a formatted string,
  ''' not a Date. AsObject has no case, so the value passes through unchanged.
  ''' </summary>
  Private Shared Function CvAs(ByVal poValue As Object, ByVal peValueAs As BpStrings.DbValueConvertAsEnum) As Object
    Dim lValue = poValue
    Select Case peValueAs
      Case BpStrings.DbValueConvertAsEnum.AsString
        lValue = CvStr(poValue)
      Case BpStrings.DbValueConvertAsEnum.AsInteger
        lValue = CvInt(poValue)
      Case BpStrings.DbValueConvertAsEnum.AsDecimal
        lValue = CvDec(poValue)
      Case BpStrings.DbValueConvertAsEnum.AsDouble
        lValue = CvDec(poValue)
      Case BpStrings.DbValueConvertAsEnum.AsDate
        lValue = CvDate(poValue)
      Case BpStrings.DbValueConvertAsEnum.AsBoolean
        lValue = CvBool(poValue)
    End Select
    Return lValue
  End Function

  ''' <summary>
  ''' Replaces every character except digits and signs with "A", so Val stops at the first one.
  ''' "12kg" gives 12, "1.5" gives 1, and "1e3" gives 1 because the exponent is broken. Overflow
  ''' returns 0.
  ''' </summary>
  Private Shared Function Val_integer(psValue As String) As Integer
    Dim lReturn As Integer = 0
    If Len(psValue) Then
      psValue = System.Text.RegularExpressions.Regex.Replace(psValue, "[^0-9+-]", "A")
      Try
        lReturn = Val(psValue)
      Catch ex As Exception
        lReturn = 0
      End Try
    End If
    Return lReturn
  End Function

  ''' <summary>
  ''' Keeps digits, signs and the point before Val, which always reads the point as the decimal mark
  ''' whatever the culture; "12.50 EUR" gives 12.5. Empty input or failure gives 0.
  ''' </summary>
  Private Shared Function Val_decimal(psValue As String) As Decimal
    Dim lReturn As Decimal = Nothing
    If Len(psValue) Then
      psValue = System.Text.RegularExpressions.Regex.Replace(psValue, "[^0-9+-.]", "A")
      Try
        lReturn = Val(psValue)
      Catch ex As Exception
        lReturn = Nothing
      End Try
    End If
    Return lReturn
  End Function

  ''' <summary>
  ''' Numbers are true when nonzero. Listed words such as "SI" or "VERO" are true in any letter
  ''' case. Other text is true only when Val_integer finds a nonzero leading number, so "2x" is True
  ''' and "NO" is False. Nothing and DBNull give False.
  ''' </summary>
  Private Shared Function CvBool(ByVal poValue As Object) As Boolean
    Dim lReturn As Boolean = False
    Try
      If Not (poValue Is Nothing) Then
        If IsNumeric(poValue) Then
          lReturn = CInt(poValue) <> 0
        Else
          Select Case poValue.ToString.ToUpper
            Case "1", "S", "SI", "Y", "YES", "TRUE", "VERO"
              lReturn = True
            Case Else
              lReturn = (Val_integer(poValue.ToString) <> 0)
          End Select
        End If
      End If
    Catch ex As Exception
      lReturn = False
    End Try
    Return lReturn
  End Function

  ''' <summary>
  ''' Numeric text loses every thousands separator before CInt, so with "." as the separator "1.234"
  ''' gives 1234. Other text goes to Val_integer, so "12 pz" gives 12. Nothing, DBNull and overflow
  ''' give 0.
  ''' </summary>
  Private Shared Function CvInt(ByVal poValue As Object) As Integer
    Dim lReturn As Integer = Nothing
    Try
      If Not (poValue Is Nothing) Then
        Dim lValue As String = poValue.ToString()
        If IsNumeric(lValue) Then
          lValue = lValue.Replace(VistaDbCurThousandSep, "")
          lReturn = CInt(lValue)
        Else
          lReturn = Val_integer(lValue)
        End If
      End If
    Catch ex As Exception
      lReturn = Nothing
    End Try
    Return lReturn
  End Function

  ''' <summary>
  ''' Text that is not numeric goes to Val_decimal; Nothing, DBNull and conversion errors give 0.
  ''' </summary>
  Private Shared Function CvDec(ByVal poValue As Object) As Decimal
    Dim lReturn As Decimal = Nothing
    Try
      If Not (poValue Is Nothing) Then
        Dim lValue As String = poValue.ToString()
        If IsNumeric(lValue) Then
          ' When there is a comma, the thousands separator is removed, so "1.234,50" becomes
          ' "1234,50" and the comma is left for CDec under the current culture. Without a comma,
          ' a point is the decimal point, e.g. "12.50" gives 12.5.
          If (lValue.Contains(",") = True) Then
            lValue = lValue.Replace(VistaDbCurThousandSep, "")
          End If
          Dim lHasComma As Boolean = lValue.Contains(",")
          Dim lHasPoint As Boolean = lValue.Contains(".")
          If (lHasComma = True) Then
            If (lHasPoint = True) Then
              lValue = lValue.Replace(VistaDbCurThousandSep, "")
            End If
          End If

          ' The point path uses the culture-independent Val. Plain digits and comma-only values go
          ' to CDec, which uses the current culture's decimal mark.
          If (lHasPoint = True) Then
            lReturn = Val_decimal(lValue)
          Else
            lReturn = CDec(lValue)
          End If
        Else
          lReturn = Val_decimal(lValue)
        End If
      End If
    Catch ex As Exception
      lReturn = Nothing
    End Try
    Return lReturn
  End Function

  ''' <summary>
  ''' Returns a date as text in day/month/year order with four-digit years, where "/" becomes the
  ''' culture's date separator. Nothing, DBNull and values CDate cannot read give "".
  ''' </summary>
  Private Shared Function CvDate(ByVal poValue As Object) As String
    Dim lReturn As String = ""
    Dim lFormat As String = "dd/MM/yyyy"
    Try
      If (poValue Is Nothing = False) Then
        If (poValue Is DBNull.Value = False) Then
          lReturn = Format(CDate(poValue), lFormat)
        End If
      End If
    Catch ex As Exception
      lReturn = ""
    End Try
    Return lReturn
  End Function

  ''' <summary>
  ''' Trailing spaces are trimmed. The words true/vero and false/falso, in any letter case, become
  ''' "1" and "0", and the text "null" becomes "". DBNull converts to "".
  ''' </summary>
  Private Shared Function CvStr(ByVal poValue As Object) As String
    Dim lReturn As String = ""
    Try
      If (poValue Is Nothing = False) Then
        lReturn = poValue.ToString().TrimEnd
        Select Case lReturn.ToLower
          Case "true", "vero"
            lReturn = "1"
          Case "false", "falso"
            lReturn = "0"
          Case "null"
            lReturn = ""
        End Select

      End If
    Catch ex As Exception
      lReturn = ""
    End Try
    Return lReturn
  End Function

  ''' <summary>
  ''' Joins the tokens and turns each "|" into a line break. An empty title becomes "Informazione".
  ''' The button pressed is returned, which VistaDbShrink uses for its OK/Cancel prompt.
  ''' </summary>
  Private Shared Function VistaDbMessage(ByVal psTitle As String _
                                 , ByVal peStyle As MsgBoxStyle _
                                 , ByVal ParamArray psMsgTokens() As String) As MsgBoxResult
    Dim lMsg As String = String.Concat(psMsgTokens).Replace("|", vbCrLf)
    If Len(psTitle) = 0 Then
      psTitle = "Informazione"
    End If
    Return MsgBox(lMsg, peStyle, psTitle)
  End Function

End Class
