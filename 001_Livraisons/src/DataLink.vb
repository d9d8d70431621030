Imports System.Threading
Imports System.Runtime.Remoting
Imports System.Data.SqlServerCe
Imports OpenNETCF.Net
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class DataLink
    ''' <summary>
    ''' Long-lived server connection. FillDataTable, SaveDataRow, SaveServer, StartConnect and
    ''' TestConnectBase use its State as the online test. RefreshStock and FillDataTable do their
    ''' reads through fresh connections built from its connection string. It is opened only through
    ''' OpenConnection.
    ''' </summary>
    Public WithEvents ConSQL As System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' Connection to the local file in \BACKUP. UpdateBase opens and closes it. FillDataTable opens
    ''' it for its deletes and result sets and leaves it open. ReplaceBase disposes it and builds a
    ''' new one after swapping the file.
    ''' </summary>
    Dim WithEvents ConCe As System.Data.SqlServerCe.SqlCeConnection
    ''' <summary>
    ''' Maps a table name to its TableDef. FillDataTable registers and refreshes the entries, and
    ''' SaveDataRow takes each row's adapter from here by the row's table name.
    ''' </summary>
    Public Tables As New CollTables
    ''' <summary>
    ''' Thread running CheckConnection; StartConnect creates one only while this is Nothing.
    ''' </summary>
    Dim Th As Threading.Thread
    ''' <summary>
    ''' Thread that hands SaveData to the UI thread. EndThSave sets it back to Nothing when a sweep
    ''' ends, so the next request can start a new one.
    ''' </summary>
    Dim ThSave As Threading.Thread
    ''' <summary>
    ''' Setting this to True ends the CheckConnection retry loop; the loop sets it back to False on
    ''' leaving, so the next run starts clear.
    ''' </summary>
    Dim _Stop As Boolean
    Dim _Mac As String
    Dim LastDate As DateTime
    ''' <summary>
    ''' Relays ConSQL.StateChange with the original sender and arguments, once the constructor has
    ''' hooked it.
    ''' </summary>
    Public Event connection_StateChange(ByVal sender As Object, ByVal e As System.Data.StateChangeEventArgs)
    ''' <summary>
    ''' Raised with StartSave and EndSave by SaveData, and with StartLoad and EndLoad by LoadData.
    ''' On the server path StartLoad is raised a second time, after the local file has been
    ''' replaced.
    ''' </summary>
    Public Event UpdateDone(ByVal Etape As String)
    ''' <summary>
    ''' The form whose Invoke carries table registration, messages and save sweeps onto the UI
    ''' thread.
    ''' </summary>
    Dim _Main As Main
    Dim _Personnel As String

    Dim ValidPerso As Boolean
    ''' <summary>
    ''' Name of the table whose row SaveDataRow is writing. While it matches, FillDataTable keeps
    ''' the DataTable already stored in that TableDef instead of swapping in the one it just read.
    ''' </summary>
    Private _LockTable As String
    Dim ThreadConnectBase As System.Threading.Thread
    ''' <summary>
    ''' Becomes True after TestConnectBase has done its full reload from the server; an exception in
    ''' that loop sets it back to False so the reload is tried again.
    ''' </summary>
    Private _Loaded As Boolean
    ''' <summary>
    ''' Set while LoadData runs, so overlapping calls return at once; the Loading property exposes
    ''' it.
    ''' </summary>
    Private _Loading As Boolean
    ''' <summary>
    ''' True while SaveData is sweeping; LoadData and TestConnectBase wait for it to fall before
    ''' going on.
    ''' </summary>
    Private _Saving As Boolean
    ''' <summary>
    ''' Set while OpenConnection is opening ConSQL; other callers of OpenConnection wait for it to
    ''' clear.
    ''' </summary>
    Private _CheckingConnect As Boolean
    Private _CheckingBase As Boolean
    ''' <summary>
    ''' Request for another save pass. SaveDataRow and SaveServer set it, and the end of SaveData
    ''' consumes it by starting a new pass.
    ''' </summary>
    Private _SaveAdded As Boolean

    ''' <summary>
    ''' Pairs a DataTable with the adapter that writes its rows to the local file. It is a
    ''' structure, so reading it from Tables yields a copy, and a change to its fields lasts only
    ''' once the copy is stored back.
    ''' </summary>
    Public Structure TableDef
        Dim Table As DataTable
        Dim CeAdapter As SqlCeDataAdapter
    End Structure

    ''' <summary>
    ''' Signature of AddTableF, which FillDataTable invokes on the UI thread to register a newly
    ''' loaded table.
    ''' </summary>
    Public Delegate Sub AddTableD(ByVal TableName As String, ByVal D As TableDef)
    ''' <summary>
    ''' Signature of MessageF, invoked on the UI thread when FillDataTable fails.
    ''' </summary>
    Public Delegate Sub MessageD(ByVal Mess As String)
    Public Delegate Sub RegisterTableEventsD(ByVal Table As DataTable)
    Public Delegate Sub UnRegisterTableEventsD(ByVal Table As DataTable)

    ''' <summary>
    ''' ACLineStatus values as compared in TestConnectBase. Only AC_LINE_ONLINE leads to a load;
    ''' AC_LINE_UNKNOWN is the starting value, kept when neither power call succeeds.
    ''' </summary>
    Private Const AC_LINE_OFFLINE As Byte = 0
    Private Const AC_LINE_ONLINE As Byte = 1
    Private Const AC_LINE_BACKUP_POWER As Byte = 2
    Private Const AC_LINE_UNKNOWN As Byte = 255
    ''' <summary>
    ''' Managed image of the native power status record. The layout is sequential and the native
    ''' function writes into it field by field, so the fields must keep this order and these sizes.
    ''' Being a class, it reaches the function as a pointer to these fields.
    ''' </summary>
    <CLSCompliant(False), StructLayout(LayoutKind.Sequential)> Public Class SYSTEM_POWER_STATUS_EX
        Public ACLineStatus As [Byte]
        Public BatteryFlag As [Byte]
        Public BatteryLifePercent As [Byte]
        Public Reserved1 As [Byte]
        Public BatteryLifeTime As [UInt32]
        Public BatteryFullLifeTime As [UInt32]
        Public Reserved2 As [Byte]
        Public BackupBatteryFlag As [Byte]
        Public BackupBatteryLifePercent As [Byte]
        Public Reserved3 As [Byte]
        Public BackupBatteryLifeTime As [UInt32]
        Public BackupBatteryFullLifeTime As [UInt32]
    End Class

    ''' <summary>
    ''' Both functions read the device power state. TestConnectBase keeps the first one's
    ''' ACLineStatus when it returns 1, then calls the second and takes its value only when the
    ''' result equals the marshaled size of SYSTEM_POWER_STATUS_EX2.
    ''' </summary>
    Private Declare Function GetSystemPowerStatusEx Lib "coredll" Alias "GetSystemPowerStatusEx" _
(ByVal lpSystemPowerStatus As SYSTEM_POWER_STATUS_EX, ByVal fUpdate As Boolean) As UInteger
    Private Declare Function GetSystemPowerStatusEx2 Lib "coredll" Alias "GetSystemPowerStatusEx2" _
    (ByVal lpSystemPowerStatus As SYSTEM_POWER_STATUS_EX2, ByVal dwLen As UInteger, _
    ByVal fUpdate As Boolean) As UInteger

    ''' <summary>
    ''' Extended record for GetSystemPowerStatusEx2. It starts with the same fields in the same
    ''' order as SYSTEM_POWER_STATUS_EX, followed by battery measurements. Marshal.SizeOf of this
    ''' class is passed as the buffer length, so adding or removing fields changes what the function
    ''' is told.
    ''' </summary>
    <CLSCompliant(False), StructLayout(LayoutKind.Sequential)> Public Class SYSTEM_POWER_STATUS_EX2

        Public ACLineStatus As [Byte]
        Public BatteryFlag As [Byte]
        Public BatteryLifePercent As [Byte]
        Public Reserved1 As [Byte]
        Public BatteryLifeTime As [UInt32]
        Public BatteryFullLifeTime As [UInt32]
        Public Reserved2 As [Byte]
        Public BackupBatteryFlag As [Byte]
        Public BackupBatteryLifePercent As [Byte]
        Public Reserved3 As [Byte]
        Public BackupBatteryLifeTime As [UInt32]
        Public BackupBatteryFullLifeTime As [UInt32]
        Public BatteryVoltage As UInteger
        Public BatteryCurrent As UInteger
        Public BatteryAverageCurrent As UInteger
        Public BatteryAverageInterval As UInteger
        Public BatterymAHourConsumed As UInteger
        Public BatteryTemperature As UInteger
        Public BackupBatteryVoltage As UInteger
        Public BatteryChemistry As Byte

    End Class
    ''' <summary>
    ''' Order of work: prepare the local database file, tidy the start-menu entries, build both
    ''' connections, start the power-watch thread, apply local schema changes, then hook the server
    ''' state event.
    ''' </summary>
    Public Sub New(ByVal Main As System.Windows.Forms.Form)
        Dim Fich() As String
        Dim Exe As String
        Me._Main = Main
        ' The local copy lives in \BACKUP and is seeded on first run from the database file
        ' shipped beside the executable. An existing copy is never overwritten here, so rows held
        ' only locally survive a restart.
        If Directory.Exists("\BACKUP") = False Then
            Directory.CreateDirectory("\BACKUP")
        End If
        If File.Exists("\BACKUP\LivraisonDatabase.sdf") = False Then
            Exe = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            File.Copy(Exe & "\LivraisonDatabase.sdf", "\BACKUP\LivraisonDatabase.sdf")
        End If
        ' The same cleanup runs for the French, German and English start-menu folders. In each,
        ' entries whose path starts with the Livraisons prefix are deleted, except Livraisons.lnk
        ' itself. A missing folder or a file that can't be deleted throws, and the empty Catch
        ' moves on to the next folder.
        Try
            Fich = Directory.GetFiles("\Windows\Menu Démarrer\Programmes")
            For i As Integer = 0 To Fich.Count - 1
                If Fich(i).StartsWith("\Windows\Menu Démarrer\Programmes\Livraisons") Then
                    If Fich(i) <> "\Windows\Menu Démarrer\Programmes\Livraisons.lnk" Then
                        File.Delete(Fich(i))
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Try
            Fich = Directory.GetFiles("\Windows\Startmenü\Programme")
            For i As Integer = 0 To Fich.Count - 1
                If Fich(i).StartsWith("\Windows\Startmenü\Programme\Livraisons") Then
                    If Fich(i) <> "\Windows\Startmenü\Programme\Livraisons.lnk" Then
                        File.Delete(Fich(i))
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Try
            Fich = Directory.GetFiles("\Windows\Start Menu\Programs")
            For i As Integer = 0 To Fich.Count - 1
                If Fich(i).StartsWith("\Windows\Start Menu\Programs\Livraisons") Then
                    If Fich(i) <> "\Windows\Start Menu\Programs\Livraisons.lnk" Then
                        File.Delete(Fich(i))
                    End If
                End If
            Next
        Catch ex As Exception
        End Try


        ' The server connection string is read by name from the configuration file. The connection
        ' is only created here; OpenConnection opens it later.
        ConSQL = New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("IXRERA").ConnectionString)
        ConCe = New System.Data.SqlServerCe.SqlCeConnection("Data Source=\BACKUP\LivraisonDatabase.sdf")

        ' TestConnectBase loads only once ConSQL is open, and that happens later through
        ' OpenConnection, so starting it before the code below does not make it load early.
        ThreadConnectBase = New Threading.Thread(AddressOf TestConnectBase)
        ' It loops for good, so it must not keep the program alive once its window is closed.
        ThreadConnectBase.IsBackground = True
        ThreadConnectBase.Start()
        ' UpdateBase opens and closes ConCe on the constructor's thread. A failure to open the
        ' local file propagates out of the constructor.
        UpdateBase()
        ' State changes are relayed only from this point on; any earlier change is not raised as
        ' connection_StateChange.
        AddHandler ConSQL.StateChange, AddressOf Con_StateChange
    End Sub

    Private Sub Con_StateChange(ByVal sender As Object, ByVal e As System.Data.StateChangeEventArgs)
        RaiseEvent connection_StateChange(sender, e)
    End Sub

    ''' <summary>
    ''' Brings an older local file up to the current schema. Each ALTER or CREATE runs in its own
    ''' Try with an empty Catch, so a statement that fails because the column or table already
    ''' exists is skipped and the rest still run. This lets it run on every start and after each
    ''' file replacement.
    ''' </summary>
    Private Sub UpdateBase()
        Dim CmdCe As New SqlCeCommand("", ConCe)
        ConCe.Open()
        CmdCe.CommandText = "ALTER TABLE SPLocStockTb ADD FUSION BIT"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        CmdCe.CommandText = "ALTER TABLE SPLocStockTb ADD CONSODIRECTE BIT"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        CmdCe.CommandText = "ALTER TABLE SPLocStockTb ADD ISRETOUR BIT"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        CmdCe.CommandText = "ALTER TABLE SPLocStockTb ADD TYP NVARCHAR(50)"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        CmdCe.CommandText = "ALTER TABLE SPLocStockTb ADD ID UNIQUEIDENTIFIER"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        ' SPPISTOLPRD must be created before the next statement adds LIBELLE. On a fresh file the
        ' CREATE makes the table and the ALTER adds LIBELLE. On an older table lacking LIBELLE the
        ' CREATE fails and the ALTER adds the column.
        CmdCe.CommandText = "CREATE TABLE SPPISTOLPRD(CB int IDENTITY (1,1) PRIMARY KEY,ET_TYPE NVARCHAR(50),PIECE NVARCHAR(50),ARTICLE NVARCHAR(50),QTE_UN_STOCK DECIMAL(18,3),LOC NVARCHAR(50),QTELOC DECIMAL(18,3))"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        CmdCe.CommandText = "ALTER TABLE SPPISTOLPRD ADD LIBELLE NVARCHAR(255)"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        CmdCe.CommandText = "ALTER TABLE SPBACSTOCK ADD LOC NVARCHAR(50)"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        CmdCe.CommandText = "ALTER TABLE ARTICLE ADD FAMILLE NVARCHAR(50)"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        ' Here CB is a plain key without IDENTITY. FillDataTable copies CB from the server for
        ' SPINVENT and for PALETTESLIVR, which is built the same way below.
        CmdCe.CommandText = "CREATE TABLE SPINVENT(CB int PRIMARY KEY,DTINVENT DATETIME)"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        ' SPINVENTDET is created before ISMODIFIED is added to it, for the same reason as
        ' SPPISTOLPRD above.
        CmdCe.CommandText = "CREATE TABLE SPINVENTDET(CB int IDENTITY (1,1) PRIMARY KEY,CBINVENT int,ARTICLE NVARCHAR(50),PALETTE NVARCHAR(50),LOC NVARCHAR(50),QTE_UN_STOCK DECIMAL(18,3),ECART DECIMAL(18,3),ISNEW BIT)"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        CmdCe.CommandText = "ALTER TABLE SPINVENTDET ADD ISMODIFIED BIT"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        CmdCe.CommandText = "CREATE TABLE SPQUERY(CB int IDENTITY (1,1) PRIMARY KEY,QUERY NVARCHAR(800))"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        CmdCe.CommandText = "CREATE TABLE PALETTESLIVR(CB int PRIMARY KEY,ARTICLE NVARCHAR(50),LOC NVARCHAR(50))"
        Try
            CmdCe.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        ' Reached only when every statement's exception has been caught. A failed Open propagates
        ' before any statement runs.
        ConCe.Close()
    End Sub

    ''' <summary>
    ''' Replaces the local SPLocStockTb rows matching one value of column Champ with the server's
    ''' current rows from the SPLocStock view. It returns False when the server's SPLocStockTb still
    ''' holds an ISNEW=1 row for that value, and on any server error, in both cases leaving local
    ''' rows untouched. Champ is placed in the SQL and filter text as given, so it must be a column
    ''' present in both places; a Code of Nothing is treated as an empty string.
    ''' </summary>
    Function RefreshStock(ByVal Code As String, ByVal Champ As String) As Boolean
        Dim Tbl As New DataTable
        Dim Rows() As DataRow
        Dim New_Row As DataRow
        Dim J As Integer
        Dim Con As SqlClient.SqlConnection = Nothing
        Dim Cmd As SqlClient.SqlCommand
        Dim Dr As SqlClient.SqlDataReader
        Try
            Con = New SqlClient.SqlConnection(ConSQL.ConnectionString)
            Cmd = New SqlClient.SqlCommand("SELECT TOP 1 CB FROM SPLocStockTb WHERE " & Champ & "=@Code AND ISNEW=1", Con)
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@Code", If(Code, "")))
            ' Twenty seconds for this lookup, far shorter than the 240 that FillDataTable allows
            ' for full table loads.
            Cmd.CommandTimeout = 20
            Con.Open()
            ' The lookup result goes through General.IsNull with -1 as the fallback; any other
            ' value means a pending new row exists on the server for this value, and the refresh
            ' stops.
            If Not (General.IsNull(Cmd.ExecuteScalar, -1) = -1) Then
                Con.Close()
                Return False
            Else
                ' The same command and its @Code parameter are reused; only the text changes, to
                ' read the view's columns.
                Cmd.CommandText = "SELECT [ARTICLE],[PALETTE],[LOC],[QTE_UN_STOCK],[ISMODIFIED],[ISNEW],[REF_INTERNE],[TERM],[FUSION],[ISRETOUR],[TYP] FROM [dbo].[SPLocStock] WHERE " & Champ & "=@Code"
                Dr = Cmd.ExecuteReader
                ' esperons que ça lise plusieurs lignes du datareader
                Tbl.Load(Dr)
                Dr.Close()
                Con.Close()
            End If
        Catch ex2 As SqlClient.SqlException
            Return False
        Catch ex As Exception
            Return False
        Finally
            ' Runs on every path, including the Return statements above. Closing an already closed
            ' SqlConnection does nothing, so the earlier Close calls don't clash with this one.
            If Not Con Is Nothing Then Con.Close()
        End Try
        Try
            ' Only rows with ISNEW=0 are replaced; local rows still waiting to reach the server
            ' are kept. Quotes in Code are doubled for the filter: Champ "PALETTE" with Code "A'1"
            ' gives PALETTE='A''1' AND ISNEW=0.
            Rows = Tables("SPLocStockTb").Table.Select(Champ & "='" & If(Code, "").Replace("'", "''") & "' AND ISNEW=0")
            For i As Integer = Rows.Count - 1 To 0 Step -1
                ' Each deletion is written only to the local file, since ToCe is True. A row that
                ' was never saved becomes Detached on Delete, and SaveDataRow then skips it.
                Rows(i).Delete()
                SaveDataRow(Rows(i), True)
            Next
            For i As Integer = 0 To Tbl.Rows.Count - 1
                New_Row = Tables("SPLocStockTb").Table.NewRow
                ' Columns are matched by name, so every column the view returns must exist in
                ' SPLocStockTb. A missing one throws and ends in the message below with False, and
                ' rows added before the failure stay in place.
                For j = 0 To Tbl.Columns.Count - 1
                    New_Row(Tbl.Columns(j).ColumnName) = Tbl.Rows(i).Item(Tbl.Columns(j).ColumnName)
                Next
                Tables("SPLocStockTb").Table.Rows.Add(New_Row)

                ' Written to the local file only; nothing goes back to the server for these rows.
                SaveDataRow(New_Row, True)
            Next
            Return True
        Catch ex As Exception
            General.Message(ex.Message, True, Nothing, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Loads one table into a new DataTable and registers it in Tables or refreshes its entry. On
    ''' the server path the server rows replace the local rows in the file, except pending ones of
    ''' SPLocStockTb and SPINVENTDET, and the table is then read back from the file. The DataTable
    ''' therefore reflects the local file, including the rows kept there and the keys it generates.
    ''' A read failure falls back to the local content.
    ''' </summary>
    Private Sub FillDataTable(ByVal TableName As String, ByVal SelectCommand As String, ByVal FromCe As Boolean)
        Dim ReadFailed As Boolean
        Dim ErrorCode As Integer

        Dim Tbl As New DataTable(TableName)

        ' With FromCe True nothing is read from the server and SelectCommand plays no part: the
        ' table is read from the local file by TableName alone. The same result comes when ConSQL
        ' is not open, because Tbl stays empty and the insert loop below adds nothing before the
        ' refill from the file.
        If FromCe Then

        Else
            If ConSQL.State = ConnectionState.Open Then
                Try
                    ' A separate connection built from ConSQL's string does the read, so ConSQL
                    ' itself, used for writes by SaveDataRow and SaveData, is not involved.
                    Dim Con As New SqlClient.SqlConnection(ConSQL.ConnectionString)
                    Dim Cmd As New SqlClient.SqlCommand(SelectCommand, Con)
                    Cmd.CommandTimeout = 240
                    Con.Open()
                    Dim dr As SqlClient.SqlDataReader = Cmd.ExecuteReader
                    Tbl.Load(dr)
                    dr.Close()
                    Con.Close()
                Catch ex2 As SqlClient.SqlException
                    ' Server error number 11 leaves the sub at once, without touching the local
                    ' file or Tables, so the table keeps what it had. Any other error waits a
                    ' second, sets ReadFailed and falls back to the local content through
                    ' FillFromCe.
                    If ex2.Number = 11 Then
                        Exit Sub
                    Else
                        If ErrorCode = 0 Then
                            ErrorCode = 1
                            Thread.Sleep(1000)
                        Else
                            General.Message(ex2.Message, True, Nothing, True)
                        End If
                    End If
                    ReadFailed = True
                    GoTo FillFromCe
                Catch ex As Exception
                    If ErrorCode = 0 Then
                        ErrorCode = 1
                        Thread.Sleep(1000)
                    Else
                        General.Message(ex.Message, True, Nothing, True)
                    End If
                    ReadFailed = True
                    GoTo FillFromCe
                End Try

                For i As Integer = 0 To Tbl.Rows.Count - 1
                    Tbl.Rows(i).SetAdded()
                Next
                Dim CmdCE As New SqlCeCommand("", ConCe)
                ' The local rows are removed before the server rows are copied in. For
                ' SPLocStockTb and SPINVENTDET, rows still flagged ISNEW or ISMODIFIED are kept,
                ' as SaveData has yet to send them. Every other table, PALETTESLIVR included, is
                ' emptied completely.
                CmdCE.CommandText = "DELETE " & TableName
                Select Case TableName
                    Case "SPLocStockTb"
                        CmdCE.CommandText &= " WHERE ISNEW=0 AND ISMODIFIED=0"
                    Case "SPINVENTDET"
                        CmdCE.CommandText &= " WHERE ISNEW=0 AND ISMODIFIED=0"
                    Case "PALETTESLIVR"
                End Select

                ' ConCe is left open after this, for the TableDirect result set further down.
                If ConCe.State = ConnectionState.Closed Then
                    ConCe.Open()
                End If
                CmdCE.ExecuteNonQuery()

            End If
        End If
FillFromCe:
        Try
            Dim D As TableDef
            Dim P As Object()
            Dim Da As SqlCeDataAdapter
            Dim Cb As SqlCeCommandBuilder
            ReDim P(1)
            ' First load of this table, so its adapter is built now. It gets its own
            ' SqlCeConnection from the same connection string, which the adapter opens and closes
            ' around each Fill and Update.
            If Me.Tables.Contains(TableName) = False Then
                Dim CeCon As New SqlCeConnection(Me.ConCe.ConnectionString)
                Da = New SqlCeDataAdapter("SELECT * FROM [" & TableName & "]", CeCon)
                Try
                    ' FillSchema serves here only to learn the column names for an explicit,
                    ' bracketed column list. With columns CB and ARTICLE the text "SELECT
                    ' [CB],[ARTICLE]," loses its last comma and becomes "SELECT [CB],[ARTICLE]
                    ' FROM [ARTICLE] ". If this fails, the adapter keeps SELECT *.
                    Da.FillSchema(Tbl, SchemaType.Source)
                    Da.SelectCommand.CommandText = "SELECT "
                    For i As Integer = 0 To Tbl.Columns.Count - 1
                        Da.SelectCommand.CommandText &= "[" & Tbl.Columns(i).ColumnName & "],"
                    Next
                    Da.SelectCommand.CommandText = Da.SelectCommand.CommandText.Substring(0, Da.SelectCommand.CommandText.Length - 1)
                    Da.SelectCommand.CommandText &= " FROM [" & TableName & "] "
                    Da = New SqlCeDataAdapter(Da.SelectCommand.CommandText, CeCon)
                Catch ex As Exception
                End Try
                ' The builder derives the insert, update and delete commands from the select.
                ' OverwriteChanges makes updates and deletes match on the primary key alone, and
                ' SetAllValues False puts only changed columns in an update. A table without a
                ' primary key makes the update and delete calls throw, which the outer Catch
                ' reports.
                Cb = New SqlCeCommandBuilder(Da)
                Cb.ConflictOption = ConflictOption.OverwriteChanges
                Cb.SetAllValues = False
                Da.InsertCommand = Cb.GetInsertCommand
                Da.UpdateCommand = Cb.GetUpdateCommand
                Da.DeleteCommand = Cb.GetDeleteCommand
                D.Table = Tbl
                D.CeAdapter = Da
                ' With this set, a row the adapter fails to write is marked with a row error and
                ' the update carries on instead of throwing.
                Da.ContinueUpdateOnError = True
                ' P holds the arguments for AddTableF, invoked on the UI thread once loading
                ' succeeds.
                P(0) = TableName
                P(1) = D
            Else
                ' Already registered, so its adapter is reused; D is a copy of the stored
                ' structure.
                D = Me.Tables(TableName)
                Da = D.CeAdapter
            End If
            Try
                ' Applies the local table's key and column settings to Tbl before any rows are
                ' added; errors here are ignored.
                Da.FillSchema(Tbl, SchemaType.Source)
            Catch ex As Exception
            End Try
            If (ReadFailed = True) Or (FromCe = True) Then
                Da.Fill(Tbl)
            Else
                ' Server path: the rows in Tbl are written into the local table through an
                ' updatable TableDirect result set on ConCe, each column matched by name.
                Dim RdCe As New SqlCeCommand
                RdCe.Connection = ConCe
                RdCe.CommandText = Tbl.TableName
                RdCe.CommandType = CommandType.TableDirect
                Dim Rs As SqlCeResultSet = RdCe.ExecuteResultSet(ResultSetOptions.Updatable)
                Dim New_record As SqlCeUpdatableRecord
                Dim ColIndex As Integer
                For j As Integer = 0 To Tbl.Rows.Count - 1
                    New_record = Rs.CreateRecord
                    For i As Integer = 0 To Tbl.Columns.Count - 1
                        ' Auto-increment columns are left for the local file to generate, except
                        ' in SPINVENT and PALETTESLIVR, whose CB values come from the server and
                        ' are copied as they are.
                        If Tbl.Columns(i).AutoIncrement = False Or TableName = "SPINVENT" Or TableName = "PALETTESLIVR" Then
                            ColIndex = New_record.GetOrdinal(Tbl.Columns(i).ColumnName)
                            New_record(ColIndex) = Tbl.Rows(j).Item(i)
                        End If
                    Next
                    Rs.Insert(New_record)
                Next
                Rs.Close()
                Rs.Dispose()
                RdCe.Dispose()
                ' Tbl is emptied and refilled from the file through the adapter. It ends up
                ' holding the server rows plus any pending rows the DELETE kept, each with the key
                ' the file holds.
                Tbl.Rows.Clear()
                Tbl.AcceptChanges()
                Da.Fill(Tbl)
            End If
            ' While SaveDataRow is writing a row of this table, the TableDef keeps its current
            ' DataTable, so the row being saved stays in the table its adapter updates; the new
            ' Tbl is then dropped.
            If Me._LockTable <> TableName Then
                D.Table = Tbl
            End If
            ' TableDef is a structure, so D is a copy. Storing it back is what makes the new Table
            ' reach the collection, and it also adds the key when the table is new.
            Me.Tables(TableName) = D
            If Me.Tables.Contains(TableName) = False Then
                _Main.Invoke(New AddTableD(AddressOf AddTableF), P)
            End If
        Catch ex As Exception
            ' The message goes through the UI thread because this method also runs on
            ' TestConnectBase's thread.
            _Main.Invoke(New MessageD(AddressOf MessageF), TableName & " " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Discards the local file, replaces it with the copy shipped beside the executable, and
    ''' reapplies UpdateBase. Every row held only locally is lost, which is why LoadData sends
    ''' pending rows and waits for any save before this call. Nothing happens when the file is
    ''' absent, and any error is shown as a message.
    ''' </summary>
    Public Sub ReplaceBase()
        Try
            If ConCe.State = ConnectionState.Open Then
                ConCe.Close()
            End If
            If File.Exists("\BACKUP\LivraisonDatabase.sdf") Then
                ConCe.Dispose()
                ConCe = Nothing
                File.Delete("\BACKUP\LivraisonDatabase.sdf")
                Dim Exe As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
                File.Copy(Exe & "\LivraisonDatabase.sdf", "\BACKUP\LivraisonDatabase.sdf")
                ' Adapters already in Tables keep their own connections built from this same
                ' connection string, so they reach the new file the next time they open.
                ConCe = New System.Data.SqlServerCe.SqlCeConnection("Data Source=\BACKUP\LivraisonDatabase.sdf")
                UpdateBase()
            End If
        Catch ex As Exception
            General.Message(ex.Message, True, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Target of MessageD; it runs on the UI thread when FillDataTable calls _Main.Invoke.
    ''' </summary>
    Private Sub MessageF(ByVal Mess As String)
        General.Message(Mess, True, Nothing, True)
    End Sub

    Private Sub AddTableF(ByVal TableName As String, ByVal D As TableDef)
        ' Target of AddTableD. Hashtable.Add throws if the name is already present.
        Me.Tables.Add(TableName, D)
    End Sub

    ''' <summary>
    ''' Reopens ConSQL and returns whether that worked. A caller arriving while another open is in
    ''' progress polls every second until _CheckingConnect clears, then returns the state the other
    ''' call left. ConSQL is first closed when its state is anything but Closed, so a broken
    ''' connection is reopened rather than reused.
    ''' </summary>
    Function OpenConnection() As Boolean
        If _CheckingConnect = True Then
Reload:
            If _CheckingConnect = True Then
                Thread.Sleep(1000)
                GoTo Reload
            Else
                Return Me.ConSQL.State = ConnectionState.Open
            End If
        Else
            _CheckingConnect = True
            Try
                If Me.ConSQL.State <> ConnectionState.Closed Then
                    Me.ConSQL.Close()
                End If
                Me.ConSQL.Open()
            Catch ex2 As SqlClient.SqlException
                _CheckingConnect = False
                Return False
            Catch ex As Exception
                _CheckingConnect = False
                Return False
            Finally
                ' The Finally clears the flag on every exit path, including the Return statements
                ' in the Catch blocks.
                _CheckingConnect = False
            End Try
            _CheckingConnect = False
            Return True
        End If
    End Function
    ''' <summary>
    ''' Retries OpenConnection every five seconds until it succeeds or _Stop is set.
    ''' </summary>
    Sub CheckConnection()
        Do Until (OpenConnection()) Or (_Stop = True)
            Thread.Sleep(5000)
        Loop
        _Stop = False
    End Sub

    ' ouverture connexion à la base sql server
    Sub StartConnect()
        ' A retry thread is started only when Th is Nothing and ConSQL is not already open. As a
        ' background thread it does not keep the program running.
        If (Me.Th Is Nothing) And (ConSQL.State <> ConnectionState.Open) Then
            Me.Th = New Threading.Thread(AddressOf CheckConnection)
            Me.Th.IsBackground = True
            Me.Th.Start()
        End If
    End Sub
    ''' <summary>
    ''' Writes one changed row. For SPLocStockTb, SPINVENTDET and SPQUERY, while ConSQL is open and
    ''' ToCe is False, the row goes to the server first, then to the local file through the table's
    ''' adapter. After a successful server write the row's flags are cleared or the row is deleted,
    ''' and a recursive call with ToCe True stores that change locally. When a server write fails
    ''' the row still reaches the file with its flags, so SaveData sends it later. Detached and
    ''' unchanged rows are ignored.
    ''' </summary>
    Sub SaveDataRow(ByVal Dr As DataRow, ByVal ToCe As Boolean)
        If Dr.RowState <> DataRowState.Detached Then
            If Dr.RowState <> DataRowState.Unchanged Then
                Me._LockTable = Dr.Table.TableName
                ' T is a copy of the registered TableDef, whose adapter writes Drs, a one-row
                ' array, at SaveCe. A table missing from Tables yields a TableDef with no adapter.
                Dim T As TableDef = Me.Tables(Dr.Table.TableName)
                Dim Drs(0) As DataRow
                Drs(0) = Dr
                Dim ErrStr As String
                If (Dr.Table.TableName = "SPLocStockTb" Or Dr.Table.TableName = "SPINVENTDET" Or Dr.Table.TableName = "SPQUERY") And Me.ConSQL.State = ConnectionState.Open And ToCe = False Then
                    ' dans ce cas c'est soit un ajout soit une mise a jour
                    If Dr.RowState = DataRowState.Added Or Dr.RowState = DataRowState.Modified Then
                        ' execution de la commande sql server
                        Dim CmdSql As New SqlClient.SqlCommand("", Me.ConSQL)
                        If Dr.Table.TableName = "SPLocStockTb" Then
                            ' Rows of SPLocStockTb are sent only when flagged ISNEW or ISMODIFIED.
                            ' Both kinds go as an INSERT carrying the flags; this table never gets
                            ' an UPDATE.
                            If General.IsNull(Dr("ISNEW"), False) Or General.IsNull(Dr("ISMODIFIED"), False) Then
                                Dim IdGuid As Guid
                                ' The ID column may come from the local schema as read-only. It is
                                ' made writable so a fresh GUID can be stored on the row, and the
                                ' same value is written into the INSERT.
                                Dr.Table.Columns("ID").ReadOnly = False

                                IdGuid = System.Guid.NewGuid()
                                Dr("ID") = IdGuid
                                ' Numbers are put into the text directly, with the quantity's
                                ' decimal comma turned into a dot, so 12,5 is sent as 12.5. Flags
                                ' go through CInt and Math.Abs because CInt(True) is -1 in Visual
                                ' Basic: True gives 1 and False gives 0. The column list of the
                                ' INSERT must stay in step with the values appended below.
                                CmdSql.CommandText = "INSERT [dbo].[SPLocStockTb]([ARTICLE],[PALETTE],[LOC],[QTE_UN_STOCK],[ISMODIFIED],[ISNEW],[REF_INTERNE],[TERM],[FUSION],[ISRETOUR],TERMINAL,ID) SELECT @ARTICLE,@PALETTE,@LOC," & General.IsNull(Dr("QTE_UN_STOCK"), 0).ToString.Replace(",", ".") & "," & Math.Abs(CInt(General.IsNull(Dr("ISMODIFIED"), False))).ToString
                                CmdSql.Parameters.Add(New SqlClient.SqlParameter("@ARTICLE", Dr("ARTICLE").ToString))
                                CmdSql.Parameters.Add(New SqlClient.SqlParameter("@PALETTE", General.IsNull(Dr("PALETTE"), "").ToString))
                                CmdSql.Parameters.Add(New SqlClient.SqlParameter("@LOC", General.IsNull(Dr("LOC"), "").ToString))
                                Dim ISNEW As Integer = Math.Abs(CInt(General.IsNull(Dr("ISNEW"), False)))
                                CmdSql.CommandText &= "," & ISNEW.ToString & ",@REF_INTERNE,"
                                CmdSql.Parameters.Add(New SqlClient.SqlParameter("@REF_INTERNE", General.IsNull(Dr("REF_INTERNE"), "").ToString))
                                Dim Term As Integer = Math.Abs(CInt(General.IsNull(Dr("TERM"), False)))
                                CmdSql.CommandText &= Term.ToString & ","
                                Dim FUSION As Integer = Math.Abs(CInt(General.IsNull(Dr("FUSION"), False)))
                                CmdSql.CommandText &= FUSION.ToString & ","
                                Dim RETOUR As Integer = Math.Abs(CInt(General.IsNull(Dr("ISRETOUR"), False)))
                                CmdSql.CommandText &= RETOUR.ToString & ",@TERMINAL,'" & IdGuid.ToString & "'"
                                ' TERMINAL carries the Ip text built by LoadMac, or an empty
                                ' string.
                                CmdSql.Parameters.Add(New SqlClient.SqlParameter("@TERMINAL", If(Ip, "")))
                                ' tentons de l'executer
                                Try
                                    If Me.ConSQL.State = ConnectionState.Closed Then
                                        Me.ConSQL.Open()
                                    End If
                                    CmdSql.ExecuteNonQuery()
                                Catch ex2 As SqlClient.SqlException
                                    ' Server errors 11 and 6 count as a lost connection and are
                                    ' not shown; any other error is shown, cut to 499 characters.
                                    ' Either way control jumps to SaveCe, so the row is kept
                                    ' locally with its flags for a later SaveData pass.
                                    If ex2.Number = 11 Or ex2.Number = 6 Then
                                        ErrStr = "Déconnecté"
                                    Else
                                        ErrStr = ex2.Message & vbNewLine & General.IsNull(ex2.StackTrace, "").ToString
                                        If ErrStr.Length > 499 Then
                                            ErrStr = ErrStr.Substring(0, 499)
                                        End If
                                        General.Message(ErrStr, True, Nothing, True)
                                    End If
                                    GoTo SaveCe
                                Catch ex As Exception
                                    ErrStr = ex.Message & vbNewLine & General.IsNull(ex.StackTrace, "").ToString
                                    If ErrStr.Length > 499 Then
                                        ErrStr = ErrStr.Substring(0, 499)
                                    End If
                                    General.Message(ErrStr, True, Nothing, True)
                                    GoTo SaveCe
                                End Try
                            End If
                            Dr.AcceptChanges()
                            ' After a successful send, a new row is removed from the local table
                            ' and file, and a modified row stays with its flag cleared. The
                            ' recursive call with ToCe True writes either change to the file.
                            If General.IsNull(Dr("ISNEW"), False) Then
                                Dr("ISNEW") = False
                                Dr.Delete()
                                ' suppression de datarow de la table datatable du datadapter
                                SaveDataRow(Dr, True)
                            ElseIf General.IsNull(Dr("ISMODIFIED"), False) Then
                                Dr("ISMODIFIED") = False
                                SaveDataRow(Dr, True)
                            End If
                        End If
                        If Dr.Table.TableName = "SPINVENTDET" Then
                            If General.IsNull(Dr("ISNEW"), False) Then
                                ' New inventory lines are inserted on the server with the
                                ' inventory number and both quantities written into the text,
                                ' commas turned into dots as above.
                                CmdSql.CommandText = "INSERT [dbo].[SPINVENTDET]([CBINVENT],[ARTICLE],[PALETTE],[LOC],[QTE_UN_STOCK],[ECART],TERMINAL) SELECT " & Dr("CBINVENT").ToString & ",@ARTICLE,@PALETTE,@LOC," & Dr("QTE_UN_STOCK").ToString.Replace(",", ".") & "," & Dr("ECART").ToString.Replace(",", ".") & ",@TERMINAL"
                                CmdSql.Parameters.Add(New SqlClient.SqlParameter("@ARTICLE", Dr("ARTICLE").ToString))
                                CmdSql.Parameters.Add(New SqlClient.SqlParameter("@PALETTE", General.IsNull(Dr("PALETTE"), "").ToString))
                                CmdSql.Parameters.Add(New SqlClient.SqlParameter("@LOC", General.IsNull(Dr("LOC"), "").ToString))
                                CmdSql.Parameters.Add(New SqlClient.SqlParameter("@TERMINAL", If(Ip, "")))
                                ' tentons d executer
                                Try
                                    If Me.ConSQL.State = ConnectionState.Closed Then
                                        Me.ConSQL.Open()
                                    End If
                                    CmdSql.ExecuteNonQuery()
                                Catch ex2 As SqlClient.SqlException
                                    If ex2.Number = 11 Or ex2.Number = 6 Then
                                        ErrStr = "Déconnecté"
                                    Else
                                        ' A server message containing "négatif" rejects the count.
                                        ' The user is asked to refresh and re-enter the lot, and
                                        ' the row is deleted locally instead of being kept for
                                        ' another try.
                                        If ex2.Message Like "*négatif*" Then
                                            General.Message("INVENTAIRE STOCK NEGATIF ACUALISEZ ET REFAITES LA SAISIE DU LOT " & Dr("PALETTE") & " " & General.IsNull(Dr("LOC"), ""), True, Nothing, True)
                                            Dr.AcceptChanges()
                                            Dr.Delete()
                                            SaveDataRow(Dr, True)
                                            Exit Sub
                                        Else
                                            ErrStr = ex2.Message & vbNewLine & General.IsNull(ex2.StackTrace, "").ToString
                                            If ErrStr.Length > 499 Then
                                                ErrStr = ErrStr.Substring(0, 499)
                                            End If
                                            General.Message(ErrStr, True, Nothing, True)
                                        End If
                                    End If
                                    GoTo SaveCe
                                Catch ex As Exception
                                    ErrStr = ex.Message & vbNewLine & General.IsNull(ex.StackTrace, "").ToString
                                    If ErrStr.Length > 499 Then
                                        ErrStr = ErrStr.Substring(0, 499)
                                    End If
                                    General.Message(ErrStr, True, Nothing, True)
                                    GoTo SaveCe
                                End Try
                                ' The row stays locally with ISNEW cleared. The recursive save
                                ' writes it, and Exit Sub skips SaveCe, since that write has
                                ' already been done.
                                Dr("ISNEW") = False
                                SaveDataRow(Dr, True)
                                Exit Sub
                            ElseIf General.IsNull(Dr("ISMODIFIED"), False) Then
                                ' A moved lot: every server SPINVENTDET row with this PALETTE gets
                                ' the new LOC.
                                CmdSql.CommandText = "UPDATE [dbo].[SPINVENTDET] SET LOC=@LOC WHERE PALETTE=@PALETTE"
                                CmdSql.Parameters.Add(New SqlClient.SqlParameter("@LOC", General.IsNull(Dr("LOC"), "").ToString))
                                CmdSql.Parameters.Add(New SqlClient.SqlParameter("@PALETTE", General.IsNull(Dr("PALETTE"), "").ToString))
                                ' Tentons d'executer
                                Try
                                    If Me.ConSQL.State = ConnectionState.Closed Then
                                        Me.ConSQL.Open()
                                    End If
                                    CmdSql.ExecuteNonQuery()
                                Catch ex2 As SqlClient.SqlException
                                    If ex2.Number = 11 Or ex2.Number = 6 Then
                                        ErrStr = "Déconnecté"
                                    Else
                                        ErrStr = ex2.Message & vbNewLine & General.IsNull(ex2.StackTrace, "").ToString
                                        If ErrStr.Length > 499 Then
                                            ErrStr = ErrStr.Substring(0, 499)
                                        End If
                                        General.Message(ErrStr, True, Nothing, True)
                                    End If
                                    GoTo SaveCe
                                Catch ex As Exception
                                    ErrStr = ex.Message & vbNewLine & General.IsNull(ex.StackTrace, "").ToString
                                    If ErrStr.Length > 499 Then
                                        ErrStr = ErrStr.Substring(0, 499)
                                    End If
                                    General.Message(ErrStr, True, Nothing, True)
                                    GoTo SaveCe
                                End Try
                                Dr.AcceptChanges()
                                Dr("ISMODIFIED") = False
                                SaveDataRow(Dr, True)
                                Exit Sub
                            End If
                        End If
                        If Dr.Table.TableName = "SPQUERY" Then
                            ' Each SPQUERY row holds a whole SQL statement, run on the server as
                            ' written; once it succeeds the row is deleted locally.
                            CmdSql.CommandText = CStr(Dr("QUERY"))
                            ' execution de la query
                            Try
                                If Me.ConSQL.State = ConnectionState.Closed Then
                                    Me.ConSQL.Open()
                                End If
                                CmdSql.ExecuteNonQuery()
                            Catch ex2 As SqlClient.SqlException
                                If ex2.Number = 11 Or ex2.Number = 6 Then
                                    ErrStr = "Déconnecté"
                                Else
                                    ErrStr = ex2.Message & vbNewLine & General.IsNull(ex2.StackTrace, "").ToString
                                    If ErrStr.Length > 499 Then
                                        ErrStr = ErrStr.Substring(0, 499)
                                    End If
                                    General.Message(ErrStr, True, Nothing, True)
                                End If
                                GoTo SaveCe
                            Catch ex As Exception
                                ErrStr = ex.Message & vbNewLine & General.IsNull(ex.StackTrace, "").ToString
                                If ErrStr.Length > 499 Then
                                    ErrStr = ErrStr.Substring(0, 499)
                                End If
                                General.Message(ErrStr, True, Nothing, True)
                                GoTo SaveCe
                            End Try
                            Dr.AcceptChanges()
                            Dr.Delete()
                            SaveDataRow(Dr, True)
                        End If
                    End If
                End If
' Reached directly for other tables, when the server is offline or ToCe is True, and after a
' failed server write.
SaveCe:
                Try
                    ' on le sauvegarde
                    T.CeAdapter.Update(Drs)
                Catch ex As SqlCeException
                    ' A SqlCeException whose message contains PK_ is reported to the user as a
                    ' value already present; any other message is shown as it is.
                    If ex.Message Like "*PK_*" Then
                        General.Message("VALEUR DEJA PRESENTE !", True, Nothing, True)
                    Else
                        General.Message(ex.Message, True, Nothing, True)
                    End If
                Catch ex As Exception
                    General.Message(ex.Message, True, Nothing, True)
                End Try
                ' Recursive calls made above also clear this when they finish.
                Me._LockTable = Nothing
                ' After a direct save while online, a SaveData pass is requested to push any other
                ' pending rows. _SaveAdded is set even while a sweep is running, which makes that
                ' sweep run one more pass. A thread is started only when ThSave is Nothing, and
                ' recursive calls never request a pass because they pass ToCe True.
                If Me.ConSQL.State = ConnectionState.Open And ToCe = False Then
                    _SaveAdded = True
                    If ThSave Is Nothing Then
                        ThSave = New System.Threading.Thread(AddressOf SaveDataOnMain)
                        ThSave.Start()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Requests a sweep only when none is already pending, using the same thread handling as the
    ''' end of SaveDataRow.
    ''' </summary>
    Sub SaveServer()
        If Me.ConSQL.State = ConnectionState.Open And _SaveAdded = False Then
            _SaveAdded = True
            If ThSave Is Nothing Then
                ThSave = New System.Threading.Thread(AddressOf SaveDataOnMain)
                ThSave.Start()
            End If
        End If
    End Sub

    Private Delegate Function SaveDataD() As Boolean
    ''' <summary>
    ''' SaveData started by SaveDataRow or SaveServer runs on the main thread, as SaveDataRow and the
    ''' screens do, so that they never use the connection and the tables at the same time.
    ''' </summary>
    Private Sub SaveDataOnMain()
        ' Invoke blocks this thread until SaveData returns on the UI thread; the Boolean result is
        ' dropped.
        _Main.Invoke(New SaveDataD(AddressOf SaveData))
    End Sub

    ''' <summary>
    ''' Sends pending local changes to the server in a fixed order: flagged SPLocStockTb rows, new
    ''' then moved SPINVENTDET rows, SPERRLIVR rows, then SPQUERY statements. Each success is
    ''' recorded locally through SaveDataRow with ToCe True. A failure ends the pass, except that a
    ''' "négatif" inventory rejection only drops that row. Returns False when error text was set,
    ''' True otherwise. A call made while _Saving is True does nothing and returns True.
    ''' </summary>
    Private Function SaveData() As Boolean
        Dim Dr As DataRow
        Dim ErrStr As String = Nothing
        Dim Rows() As DataRow
        Try
            If _Saving = False Then
                _Saving = True
                RaiseEvent UpdateDone("StartSave")
                Dim CmdSql As New SqlClient.SqlCommand("", Me.ConSQL)
' Control comes back here from Error2 when another pass has been requested.
Reload:
                If Not (General.Ds.Tables("SPLocStockTb").Table Is Nothing) Then
                    ' Rows flagged for the server are taken in ascending CB order.
                    Rows = General.Ds.Tables("SPLocStockTb").Table.Select("ISMODIFIED=1 OR ISNEW=1", "CB ASC")
                    For i As Integer = 0 To Rows.Length - 1
                        Dr = Rows(i)
                        Dim IdGuid As Guid
                        Dr.Table.Columns("ID").ReadOnly = False

                        IdGuid = System.Guid.NewGuid()
                        ' An ID already set by an earlier attempt in SaveDataRow is kept, so a
                        ' retried row is sent with the same GUID; the new GUID is used only when
                        ' ID is empty.
                        If IsDBNull(Dr("ID")) Then
                            Dr("ID") = IdGuid
                        End If

                        CmdSql.Parameters.Clear()
                        CmdSql.CommandText = "INSERT [dbo].[SPLocStockTb]([ARTICLE],[PALETTE],[LOC],[QTE_UN_STOCK],[ISMODIFIED],[ISNEW],[REF_INTERNE],[TERM],[FUSION],[ISRETOUR],TERMINAL,ID) SELECT @ARTICLE,@PALETTE,@LOC," & General.IsNull(Dr("QTE_UN_STOCK"), 0).ToString.Replace(",", ".") & "," & Math.Abs(CInt(General.IsNull(Dr("ISMODIFIED"), False))).ToString
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@ARTICLE", Dr("ARTICLE").ToString))
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@PALETTE", General.IsNull(Dr("PALETTE"), "").ToString))
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@LOC", General.IsNull(Dr("LOC"), "").ToString))
                        Dim ISNEW As Integer = Math.Abs(CInt(General.IsNull(Dr("ISNEW"), False)))
                        CmdSql.CommandText &= "," & ISNEW.ToString & ",@REF_INTERNE,"
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@REF_INTERNE", General.IsNull(Dr("REF_INTERNE"), "").ToString))
                        Dim Term As Integer = Math.Abs(CInt(General.IsNull(Dr("TERM"), False)))
                        CmdSql.CommandText &= Term.ToString & ","
                        Dim FUSION As Integer = Math.Abs(CInt(General.IsNull(Dr("FUSION"), False)))
                        CmdSql.CommandText &= FUSION.ToString & ","
                        Dim RETOUR As Integer = Math.Abs(CInt(General.IsNull(Dr("ISRETOUR"), False)))
                        CmdSql.CommandText &= RETOUR.ToString & ",@TERMINAL,'" & Dr("ID").ToString & "'"
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@TERMINAL", If(Ip, "")))
                        ' tentons de l'executer
                        Try
                            If Me.ConSQL.State = ConnectionState.Closed Then
                                Me.ConSQL.Open()
                            End If
                            CmdSql.ExecuteNonQuery()
                        Catch ex2 As SqlClient.SqlException
                            If ex2.Number = 11 Or ex2.Number = 6 Then
                                ErrStr = "Déconnecté"
                            Else
                                ErrStr = ex2.Message & vbNewLine & General.IsNull(ex2.StackTrace, "").ToString
                                If ErrStr.Length > 499 Then
                                    ErrStr = ErrStr.Substring(0, 499)
                                End If
                                General.Message(ErrStr, True, Nothing, True)
                            End If
                            ' A failure skips the rest of this pass, straight to Error2; rows not
                            ' yet sent keep their flags.
                            GoTo Error2
                        Catch ex As Exception
                            ErrStr = ex.Message & vbNewLine & General.IsNull(ex.StackTrace, "").ToString
                            If ErrStr.Length > 499 Then
                                ErrStr = ErrStr.Substring(0, 499)
                            End If
                            General.Message(ErrStr, True, Nothing, True)
                            GoTo Error2
                        End Try
                        ' A modified row stays locally with its flag cleared; a new row is deleted
                        ' locally. The recursive SaveDataRow writes either change to the file.
                        If General.IsNull(Dr("ISMODIFIED"), False) Then
                            Dr("ISMODIFIED") = False
                        End If
                        If General.IsNull(Dr("ISNEW"), False) Then
                            Dr.Delete()
                        End If
                        ' suppression de datarow de la table datatable du datadapter
                        SaveDataRow(Dr, True)
                    Next
                End If
                ' SPINVENTDET is re-read from the local file before its rows are scanned.
                Call FillDataTable("SPINVENTDET", "SELECT * FROM SPINVENTDET", True)
                If Not (General.Ds.Tables("SPINVENTDET").Table Is Nothing) Then
                    Rows = General.Ds.Tables("SPINVENTDET").Table.Select("ISNEW=1")
                    For i As Integer = 0 To Rows.Length - 1
                        Dr = Rows(i)
                        CmdSql.Parameters.Clear()
                        CmdSql.CommandText = "INSERT [dbo].[SPINVENTDET]([CBINVENT],[ARTICLE],[PALETTE],[LOC],[QTE_UN_STOCK],[ECART],TERMINAL) SELECT " & Dr("CBINVENT").ToString & ",@ARTICLE,@PALETTE,@LOC," & Dr("QTE_UN_STOCK").ToString.Replace(",", ".") & "," & Dr("ECART").ToString.Replace(",", ".") & ",@TERMINAL"
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@ARTICLE", Dr("ARTICLE").ToString))
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@PALETTE", General.IsNull(Dr("PALETTE"), "").ToString))
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@LOC", General.IsNull(Dr("LOC"), "").ToString))
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@TERMINAL", If(Ip, "")))
                        ' tentons d executer
                        Try
                            If Me.ConSQL.State = ConnectionState.Closed Then
                                Me.ConSQL.Open()
                            End If
                            CmdSql.ExecuteNonQuery()
                        Catch ex2 As SqlClient.SqlException
                            If ex2.Number = 11 Or ex2.Number = 6 Then
                                ErrStr = "Déconnecté"
                            Else
                                ' Unlike SaveDataRow, the rejected row is dropped and the loop
                                ' goes on to the next row instead of ending the pass.
                                If ex2.Message Like "*négatif*" Then
                                    General.Message("INVENTAIRE STOCK NEGATIF ACUALISEZ ET REFAITES LA SAISIE DU LOT " & Dr("PALETTE") & " " & General.IsNull(Dr("LOC"), ""), True, Nothing, True)
                                    Dr.AcceptChanges()
                                    Dr.Delete()
                                    SaveDataRow(Dr, True)
                                    Continue For
                                Else
                                    ErrStr = ex2.Message & vbNewLine & General.IsNull(ex2.StackTrace, "").ToString
                                    If ErrStr.Length > 499 Then
                                        ErrStr = ErrStr.Substring(0, 499)
                                    End If
                                    General.Message(ErrStr, True, Nothing, True)
                                End If
                            End If
                            GoTo Error2
                        Catch ex As Exception
                            ErrStr = ex.Message & vbNewLine & General.IsNull(ex.StackTrace, "").ToString
                            If ErrStr.Length > 499 Then
                                ErrStr = ErrStr.Substring(0, 499)
                            End If
                            General.Message(ErrStr, True, Nothing, True)
                            GoTo Error2
                        End Try
                        Dr("ISNEW") = False
                        SaveDataRow(Dr, True)
                    Next
                End If
                If Not (General.Ds.Tables("SPINVENTDET").Table Is Nothing) Then
                    Rows = General.Ds.Tables("SPINVENTDET").Table.Select("ISMODIFIED=1")
                    For i As Integer = 0 To Rows.Length - 1
                        Dr = Rows(i)
                        CmdSql.Parameters.Clear()
                        ' Same statement as in SaveDataRow: every server row for this lot gets the
                        ' new LOC.
                        CmdSql.CommandText = "UPDATE [dbo].[SPINVENTDET] SET LOC=@LOC WHERE PALETTE=@PALETTE"
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@LOC", General.IsNull(Dr("LOC"), "").ToString))
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@PALETTE", General.IsNull(Dr("PALETTE"), "").ToString))
                        ' Tentons d'executer
                        Try
                            If Me.ConSQL.State = ConnectionState.Closed Then
                                Me.ConSQL.Open()
                            End If
                            CmdSql.ExecuteNonQuery()
                        Catch ex2 As SqlClient.SqlException
                            If ex2.Number = 11 Or ex2.Number = 6 Then
                                ErrStr = "Déconnecté"
                            Else
                                ErrStr = ex2.Message & vbNewLine & General.IsNull(ex2.StackTrace, "").ToString
                                If ErrStr.Length > 499 Then
                                    ErrStr = ErrStr.Substring(0, 499)
                                End If
                                General.Message(ErrStr, True, Nothing, True)
                            End If
                            GoTo Error2
                        Catch ex As Exception
                            ErrStr = ex.Message & vbNewLine & General.IsNull(ex.StackTrace, "").ToString
                            If ErrStr.Length > 499 Then
                                ErrStr = ErrStr.Substring(0, 499)
                            End If
                            General.Message(ErrStr, True, Nothing, True)
                            GoTo Error2
                        End Try
                        Dr("ISMODIFIED") = False
                        SaveDataRow(Dr, True)
                    Next
                End If

                If Not (General.Ds.Tables("SPERRLIVR").Table Is Nothing) Then
                    Rows = General.Ds.Tables("SPERRLIVR").Table.Select
                    ' Every SPERRLIVR row is sent to the server's SPErrStock table, from the last
                    ' array element back, and deleted locally once sent.
                    For i As Integer = Rows.Length - 1 To 0 Step -1
                        Dr = Rows(i)
                        CmdSql.Parameters.Clear()
                        ' DTCREATION goes into the text as day/month/year then
                        ' hours:minutes:seconds. Any dot in the formatted result becomes a colon,
                        ' for cultures whose separators produce dots.
                        CmdSql.CommandText = "INSERT SPErrStock(ARTICLE,PALETTE,LOC,MESS,DTCREATION,TERMINAL) SELECT @ARTICLE,@PALETTE,@LOC,@MESS,'" & CDate(Dr("DTCREATION")).ToString("dd/MM/yyyy HH:mm:ss").Replace(".", ":") & "',@TERMINAL"
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@ARTICLE", Dr("ARTICLE").ToString))
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@PALETTE", General.IsNull(Dr("PALETTE"), "").ToString))
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@LOC", General.IsNull(Dr("LOC"), "").ToString))
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@MESS", General.IsNull(Dr("MESS"), "").ToString))
                        CmdSql.Parameters.Add(New SqlClient.SqlParameter("@TERMINAL", If(Ip, "")))
                        ' tentons de l'executer
                        Try
                            If Me.ConSQL.State = ConnectionState.Closed Then
                                Me.ConSQL.Open()
                            End If
                            CmdSql.ExecuteNonQuery()
                        Catch ex2 As SqlClient.SqlException
                            If ex2.Number = 11 Or ex2.Number = 6 Then
                                ErrStr = "Déconnecté"
                            Else
                                ErrStr = ex2.Message & vbNewLine & General.IsNull(ex2.StackTrace, "").ToString
                                If ErrStr.Length > 499 Then
                                    ErrStr = ErrStr.Substring(0, 499)
                                End If
                                General.Message(ErrStr, True, Nothing, True)
                            End If
                            GoTo Error2
                        Catch ex As Exception
                            ErrStr = ex.Message & vbNewLine & General.IsNull(ex.StackTrace, "").ToString
                            If ErrStr.Length > 499 Then
                                ErrStr = ErrStr.Substring(0, 499)
                            End If
                            General.Message(ErrStr, True, Nothing, True)
                            GoTo Error2
                        End Try
                        Dr.Delete()
                        ' suppression de datarow de la table datatable du datadapter
                        SaveDataRow(Dr, True)
                    Next
                End If

                If Not (General.Ds.Tables("SPQUERY").Table Is Nothing) Then
                    Rows = General.Ds.Tables("SPQUERY").Table.Select
                    ' The stored statements run from the last array element back. On any error the
                    ' loop stops and the remaining statements wait for the next pass.
                    For i As Integer = Rows.Length - 1 To 0 Step -1
                        Dr = Rows(i)
                        CmdSql.Parameters.Clear()
                        CmdSql.CommandText = CStr(Dr("QUERY"))
                        ' tentons de l'executer
                        Try
                            If Me.ConSQL.State = ConnectionState.Closed Then
                                Me.ConSQL.Open()
                            End If
                            CmdSql.ExecuteNonQuery()
                        Catch ex2 As SqlClient.SqlException
                            If ex2.Number = 11 Or ex2.Number = 6 Then
                                ErrStr = "Déconnecté"
                                Exit For
                            Else
                                ErrStr = ex2.Message & vbNewLine & General.IsNull(ex2.StackTrace, "").ToString
                                If ErrStr.Length > 499 Then
                                    ErrStr = ErrStr.Substring(0, 499)
                                End If
                                General.Message(ErrStr, True, Nothing, True)
                            End If
                            Exit For
                        Catch ex As Exception
                            ErrStr = ex.Message & vbNewLine & General.IsNull(ex.StackTrace, "").ToString
                            If ErrStr.Length > 499 Then
                                ErrStr = ErrStr.Substring(0, 499)
                            End If
                            General.Message(ErrStr, True, Nothing, True)
                            Exit For
                        End Try
                        Dr.Delete()
                        ' suppression de datarow de la table datatable du datadapter
                        SaveDataRow(Dr, True)
                    Next
                End If
Error2:
                ' When _SaveAdded was set before or during this pass, control returns to Reload
                ' for another full pass. SaveDataRow and SaveServer set it before starting the
                ' thread, so a sweep begun through SaveDataOnMain makes at least two passes.
                If _SaveAdded = True Then
                    _SaveAdded = False
                    GoTo Reload
                End If
                _Saving = False
                RaiseEvent UpdateDone("EndSave")
                ' Sets ThSave back to Nothing so the next request can start a new thread.
                _Main.Invoke(New EndThSaveD(AddressOf EndThSave))
            End If
        Catch ex As Exception
            ErrStr = ex.Message & vbNewLine & General.IsNull(ex.StackTrace, "").ToString
            If ErrStr.Length > 499 Then
                ErrStr = ErrStr.Substring(0, 499)
            End If
            General.Message(ErrStr, True, Nothing, True)
        End Try
        ' In Visual Basic an empty string compares equal to Nothing, so only non-empty error text
        ' makes the result False.
        If ErrStr <> Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Delegate Sub EndThSaveD()
    Private Sub EndThSave()
        ThSave = Nothing
    End Sub
    ''' <summary>
    ''' With FromCe True, every table is loaded from the local file and the server connection is
    ''' then sought in the background. With FromCe False, pending changes are sent first when Save
    ''' is True, the load being abandoned if that fails. Then any running save is awaited, the local
    ''' file is replaced, and every table is loaded from the server into it. Overlapping calls
    ''' return at once while _Loading is set.
    ''' </summary>
    Public Sub LoadData(ByVal FromCe As Boolean, ByVal Save As Boolean)
        Dim Col As DataColumn
        Dim Rows() As DataRow
        If _Loading = False Then
            _Loading = True
            Try
                RaiseEvent UpdateDone("StartLoad")
                If FromCe Then
                    FillDataTable("SPLocStockTb", "SELECT * FROM SPLocStockTb", FromCe)
                    General.Ds.Tables("SPLocStockTb").Table.Columns("TYP").AllowDBNull = True


                    FillDataTable("ARTICLE", "SELECT * FROM ARTICLE", FromCe)
                    FillDataTable("SPBACSTOCK", "SELECT * FROM SPBACSTOCK", FromCe)
                    FillDataTable("SPPISTOLPRD", "SELECT * FROM SPPISTOLPRD", FromCe)

                    FillDataTable("SPINVENT", "SELECT * FROM SPINVENT", FromCe)
                    FillDataTable("SPINVENTDET", "SELECT * FROM SPINVENTDET", FromCe)
                    FillDataTable("SPQUERY", "SELECT * FROM SPQUERY", FromCe)
                    FillDataTable("PALETTESLIVR", "SELECT * FROM PALETTESLIVR", FromCe)
                    ' Local data is ready; the server connection is now sought on a retry thread.
                    StartConnect()
                Else
                    If Save Then
                        If _Saving = False Then
                            ' Pending rows must reach the server before the ReplaceBase call below
                            ' discards the file. On failure the load stops and the current local
                            ' data stays.
                            If SaveData() = False Then
                                _Loading = False
                                Exit Sub
                            End If
                        End If
                    End If
                    ' Also waits, one second at a time, for a sweep started elsewhere.
                    Do Until _Saving = False
                        Thread.Sleep(1000)
                    Loop
                    General.Ds.ReplaceBase()
                    RaiseEvent UpdateDone("StartLoad")
                    ' The select reads the SPLocStock view and is stored into the local
                    ' SPLocStockTb table. Its column list has no CB, so CB comes only from the
                    ' local schema.
                    FillDataTable("SPLocStockTb", "SELECT [ARTICLE],[PALETTE],[LOC],[QTE_UN_STOCK],[ISMODIFIED],[ISNEW],[REF_INTERNE],[TERM],[FUSION],[ISRETOUR],[TYP],ID FROM [dbo].[SPLocStock]", FromCe)
                    General.Ds.Tables("SPLocStockTb").Table.Columns("TYP").AllowDBNull = True
                    ' CB is added as an auto-increment column when the local schema did not supply
                    ' it; SaveData orders pending rows by it.
                    If General.Ds.Tables("SPLocStockTb").Table.Columns.Contains("CB") = False Then
                        Col = New DataColumn("CB", GetType(Integer))
                        Col.AutoIncrement = True
                        General.Ds.Tables("SPLocStockTb").Table.Columns.Add(Col)
                    End If

                    FillDataTable("ARTICLE", "SELECT ARTICLE,DESIGNATION,LOCALISATION,FAMILLE FROM ARTICLE WHERE ISNULL(SPGSPALETTE,0)=1", FromCe)
                    ' CB arrives as four-digit text: 7 becomes '00007', whose last four characters
                    ' give '0007'.
                    FillDataTable("SPBACSTOCK", "SELECT RIGHT('0000' + CONVERT(NVARCHAR,CB),4) CB,ARTICLE,CONSODIRECT,ALIMSSENS,LOC FROM SPBACSTOCK", FromCe)
                    FillDataTable("SPPISTOLPRD", "EXEC SPPISTOLPRD", FromCe)

                    ' Only inventories whose BLOQUE is null or 0 are read.
                    FillDataTable("SPINVENT", "SELECT CB,DTINVENT FROM SPINVENT WHERE ISNULL(BLOQUE,0)=0", FromCe)
                    ' Inventory lines are loaded only when exactly one open inventory exists.
                    ' ISNEW and ISMODIFIED arrive as constant 0, so every loaded row counts as
                    ' already on the server, and both columns are then made writable for later
                    ' flagging. With no open inventory, every local line is deleted from the table
                    ' and the file; with several, the lines are not reloaded.
                    If Tables("SPINVENT").Table.Rows.Count = 1 Then
                        FillDataTable("SPINVENTDET", "SELECT CBINVENT,ARTICLE,PALETTE,LOC,QTE_UN_STOCK,ECART,0 ISNEW,0 ISMODIFIED FROM SPINVENTDET WHERE CBINVENT=" & Tables("SPINVENT").Table.Rows(0).Item("CB").ToString, FromCe)
                        Tables("SPINVENTDET").Table.Columns("ISNEW").ReadOnly = False
                        Tables("SPINVENTDET").Table.Columns("ISMODIFIED").ReadOnly = False
                        Tables("SPINVENTDET").Table.Columns("ISMODIFIED").AllowDBNull = True
                    Else
                        If Tables("SPINVENT").Table.Rows.Count = 0 Then
                            Rows = Tables("SPINVENTDET").Table.Select
                            For i As Integer = Rows.Count - 1 To 0 Step -1
                                Rows(i).Delete()
                                SaveDataRow(Rows(i), True)
                            Next
                        End If
                    End If
                    ' Lots from SPCOLISLIVR whose ET_GLOBAL type is 'Série' or 'Lancement
                    ' sous-ensembles' and whose PREPAR is null or 0.
                    FillDataTable("PALETTESLIVR", "SELECT S.CB,S.ARTICLE,S.LOC FROM ET_GLOBAL E INNER JOIN SPCOLISLIVR S ON E.ET_GLOBAL=S.ET_GLOBAL WHERE (E.TYPE='Série' OR E.TYPE='Lancement sous-ensembles') AND ISNULL(S.PREPAR,0)=0", FromCe)
                End If
                RaiseEvent UpdateDone("EndLoad")
            Finally
                ' A load that fails part way must not leave the next ones refused.
                _Loading = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' True while LoadData runs; its Finally clears the flag even when a load fails.
    ''' </summary>
    ReadOnly Property Loading() As Boolean
        Get
            Return _Loading
        End Get
    End Property


    Public Delegate Sub ThreadSleepD()
    Private Sub ThreadSleepF()
        System.Threading.Thread.Sleep(1)
    End Sub

    ''' <summary>
    ''' Like the loaders below, this passes FromCe True, so TableName is read from the local file
    ''' and the select text is not used.
    ''' </summary>
    Private Sub LoadETFromCe()
        Me.FillDataTable("SCANET", "SELECT * FROM SPSCANET", True)
    End Sub

    Private Sub LoadLGFromCe()
        Me.FillDataTable("SCANLG", "SELECT * FROM SPSCANLG", True)
    End Sub

    Private Sub LoadSCANFromCe()
        Me.FillDataTable("SCANCONT", "SELECT * FROM SPSCANCONT", True)
    End Sub
    Private Sub LoadINVENTAIREFromCe()
        Me.FillDataTable("INVENTAIRE", "SELECT * FROM INVENTAIRE", True)
    End Sub
    Private Sub LoadMVTFromCe()
        Me.FillDataTable("GSMVT", "SELECT M.PALETTE,CASE WHEN CONVERT(INT,LEFT(PALETTE,1))>4 THEN M.ARTICLE ELSE '?' END ARTICLE,SUM(QTE_UN_STOCK) QTE_UN_STOCK,M.LOC,0 MODLOC,MAX(DTMVT) DTMVT,MAX(SPHUM) SPHUM,SUM(ISNULL(SPQTE_UN_STOCKMF,QTE_UN_STOCK)) QTE_UN_STOCKMF,MAX(SPPOIDS) SPPOIDS  FROM GSMVT M WHERE (CONVERT(INT,LEFT(PALETTE,1))>4 OR ISNULL(LOC,'')='') GROUP BY M.PALETTE,CASE WHEN CONVERT(INT,LEFT(PALETTE,1))>4 THEN M.ARTICLE ELSE '?' END,M.LOC HAVING SUM(M.QTE_UN_STOCK)>0", True)
    End Sub
    Private Sub LoadSECHFromCe()
        Me.FillDataTable("SPVIDSECH", "SELECT * FROM SPVIDSECH", True)
    End Sub

    Private Sub LoadERRFromCe()
        Me.FillDataTable("SPERRLIVR", "SELECT * FROM SPERRLIVR", True)
    End Sub
    ''' <summary>
    ''' Read lazily through LoadMac. Visual Basic compares Nothing and "" as equal, so an empty
    ''' value triggers another read.
    ''' </summary>
    ReadOnly Property Mac() As String
        Get
            If _Mac = Nothing Then
                LoadMac()
            End If
            Return _Mac
        End Get
    End Property

    Private _Ip As String
    ''' <summary>
    ''' Read lazily like Mac. When no adapter exists at all, LoadMac leaves _Ip unset, so each read
    ''' of Ip scans the adapters again.
    ''' </summary>
    ReadOnly Property Ip() As String
        Get
            If _Ip = Nothing Then
                LoadMac()
            End If
            Return _Ip
        End Get
    End Property

    ''' <summary>
    ''' Takes the first adapter of Ethernet type. The MAC text joins each byte's decimal value with
    ''' no separator, so bytes 0, 17 and 171 give "017171". Ip is the adapter's current address,
    ''' with "DHCP" appended when DHCP is on. Both become "Inconnu" when there are adapters but none
    ''' of Ethernet type.
    ''' </summary>
    Sub LoadMac()
        Dim Adapter As OpenNETCF.Net.Adapter
        Dim Adapters As OpenNETCF.Net.AdapterCollection
        _Mac = ""
        Adapters = Networking.GetAdapters
        Adapter = Nothing
        If Adapters.Count > 0 Then
            For i As Integer = 0 To Adapters.Count - 1
                If Adapters(i).Type = OpenNETCF.Net.AdapterType.Ethernet Then
                    Adapter = Adapters(i)
                    Exit For
                End If
            Next
            If Adapter Is Nothing Then
                _Mac = "Inconnu"
                _Ip = "Inconnu"
            Else
                For i As Integer = 0 To Adapter.MacAddress.Length - 1
                    _Mac &= Adapter.MacAddress(i).ToString
                Next
                _Ip = Adapter.CurrentIpAddress
                If Adapter.DhcpEnabled Then
                    _Ip &= "DHCP"
                End If
            End If
        Else
            _Mac = "Inconnu"

        End If
    End Sub

    ''' <summary>
    ''' TestConnectBase sets this back to Nothing on every check while the device reports external
    ''' power.
    ''' </summary>
    Property Personnel() As String
        Get
            Return _Personnel
        End Get
        Set(ByVal Value As String)
            _Personnel = Value
        End Set
    End Property

    ''' <summary>
    ''' Polls the power state every five seconds for the life of the program. While the device
    ''' reports external power, it clears Personnel and, once per run, waits for the server
    ''' connection and for any save, then runs a full server reload with saving. An exception sets
    ''' _Loaded back to False, so the reload is tried again on a later tick.
    ''' </summary>
    Private Sub TestConnectBase()
        Dim OnLine As Boolean = True
        Do While OnLine
            Try
                Dim ACLineStatus As Byte = AC_LINE_UNKNOWN
                Dim SystemPowerStatus As New SYSTEM_POWER_STATUS_EX
                Dim SysPsEx2 As New SYSTEM_POWER_STATUS_EX2

                ' GetSystemPowerStatusEx fills the basic record. The EX2 result overrides it only
                ' when that call reports writing the full record size.
                If GetSystemPowerStatusEx(SystemPowerStatus, False) = 1 Then
                    ACLineStatus = SystemPowerStatus.ACLineStatus
                End If
                If GetSystemPowerStatusEx2(SysPsEx2, Marshal.SizeOf(SysPsEx2), False) = Marshal.SizeOf(SysPsEx2) Then
                    ACLineStatus = SysPsEx2.ACLineStatus
                End If
                If ACLineStatus = AC_LINE_ONLINE Then
                    _Personnel = Nothing
                    If Not _Loaded Then
                        ' This thread never opens ConSQL; it waits until OpenConnection has done
                        ' so, polling every 10 ms.
                        Do Until ConSQL.State = ConnectionState.Open
                            Thread.Sleep(10)
                        Loop
                        Do Until _Saving = False
                            Thread.Sleep(10)
                        Loop
                        Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                        Me.LoadData(False, True)
                        Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
                        _Loaded = True
                    End If
                End If
            Catch ex As Exception
                _Loaded = False
            End Try
            Thread.Sleep(5000)
        Loop
    End Sub

    ''' <summary>
    ''' Hashtable of TableDef keyed by table name. Reading a missing name returns Nothing, which as
    ''' a structure is a TableDef whose Table and CeAdapter are Nothing; the "Table Is Nothing"
    ''' checks in SaveData depend on this. Values come back as copies.
    ''' </summary>
    Class CollTables
        Inherits Hashtable
        Default Public Overloads Property Item(ByVal Key As Object) As TableDef
            Get
                Dim R As Object = MyBase.Item(Key)
                If R Is Nothing Then
                    Return Nothing
                Else
                    Return R
                End If
            End Get
            Set(ByVal Value As TableDef)
                MyBase.Item(Key) = Value
            End Set
        End Property
    End Class
End Class
