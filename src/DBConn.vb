''' <summary>
''' Wraps one SQLite connection together with the adapter, data set, view and table of the last
''' LoadData call. Only the SQLiteDB type does real work. The SqlCe branches are empty and leave
''' each function's default return value.
''' </summary>
Public Class DBConn

    ' Datenbankeigenschaften
    Private m_DBType As DBTypes = DBTypes.SQLiteDB
    Private m_DBFile As String = ""
    Private m_DBServer As String = ""
    Private m_DBName As String = ""
    Private m_DBUser As String = ""
    Private m_DBPassword As String = ""

    ' Connectionstrings
    Private m_ConnStrSqlCe As String = "Data Source=.\SQLEXPRESS;AttachDbFilename=%DBFILE%;Integrated Security=True;User Instance=True"
    ''' <summary>
    ''' OpenDB replaces %DBFILE% with DBFile, so DBFile must be set before opening.
    ''' </summary>
    Private m_ConnStrSqlite As String = "Data Source=%DBFILE%;"

    ' Connection-Objekte
    Private m_ConnSqlite As System.Data.SQLite.SQLiteConnection

    ' Data-Adapter
    Private m_DataAdapterSqlite As System.Data.SQLite.SQLiteDataAdapter

    ' Kommando-Objekte
    Private m_CommandSqlite As System.Data.SQLite.SQLiteCommand

    ' Daten-Sets
    Private m_DBDataSet As DataSet

    ' Daten-View
    Private m_DBDataView As DataView

    ' Daten-Tabelle
    Private m_DBTable As DataTable

    ' Auto-Increment Wert
    Private m_AutoIncValue As Integer

    ' Bezeichner um Feldnamen etc einzuschliessen
    Private m_DBIdentifier As String = "[]"

    ' Wildcard für Suche
    Private m_DBWildcard As String = "%"

#Region "Eigenschaften"

    Public Enum DBTypes
        SqlCeServerFile
        SqlCeServerDB
        SQLiteDB
    End Enum

    ' Datenbanktyp (mdb, sdf, etc)
    Public Property DBType() As DBTypes
        Set(ByVal Value As DBTypes)
            m_DBType = Value
        End Set
        Get
            Return m_DBType
        End Get
    End Property

    ' Datenbankdatei (Pfad) (für mdb und sdf)
    Public Property DBFile() As String
        Set(ByVal Value As String)
            m_DBFile = Value
        End Set
        Get
            Return m_DBFile
        End Get
    End Property

    ' Datenbankname (für SQL-Datenbanken)
    Public Property DBName() As String
        Set(ByVal Value As String)
            m_DBName = Value
        End Set
        Get
            Return m_DBName
        End Get
    End Property

    ' Datenbankserver (z.b. localhost, ip-adresse etc.)
    Public Property DBServer() As String
        Set(ByVal Value As String)
            m_DBServer = Value
        End Set
        Get
            Return m_DBServer
        End Get
    End Property

    ' Datenbank-Benutzername
    Public Property DBUser() As String
        Set(ByVal Value As String)
            m_DBUser = Value
        End Set
        Get
            Return m_DBUser
        End Get
    End Property

    ' Datenbankpasswort
    Public Property DBPassword() As String
        Set(ByVal Value As String)
            m_DBPassword = Value
        End Set
        Get
            Return m_DBPassword
        End Get
    End Property

    ' Sqlite Data Adapter (wird für das Updaten der Tabelle benötigt!)
    Public Property DBDataAdapterSqlite() As System.Data.SQLite.SQLiteDataAdapter
        Set(ByVal Value As System.Data.SQLite.SQLiteDataAdapter)
            m_DataAdapterSqlite = Value
        End Set
        Get
            Return m_DataAdapterSqlite
        End Get
    End Property

    ' Daten-Set mit Daten aus der Datenbank
    Public Property DBDataSet() As DataSet
        Set(ByVal Value As DataSet)
            m_DBDataSet = Value
        End Set
        Get
            Return m_DBDataSet
        End Get
    End Property

    ' Daten-View mit Daten aus dem DataSet
    Public Property DBDataView() As DataView
        Set(ByVal Value As DataView)
            m_DBDataView = Value
        End Set
        Get
            Return m_DBDataView
        End Get
    End Property

    ' Daten-Tabelle mit Daten aus dem View
    Public Property DBTable() As DataTable
        Set(ByVal Value As DataTable)
            m_DBTable = Value
        End Set
        Get
            Return m_DBTable
        End Get
    End Property

    ' Bezeichner für Feld- und Tabellennamen
    Public Property DBIdentifier() As String
        Set(ByVal Value As String)
            m_DBIdentifier = Value
        End Set
        Get
            Return m_DBIdentifier
        End Get
    End Property

    ' Wildcard-Zeichen
    Public Property DBWildcard() As String
        Set(ByVal Value As String)
            m_DBWildcard = Value
        End Set
        Get
            Return m_DBWildcard
        End Get
    End Property

    ' wert des letzten Auto-Incrementierten Wertes, nur lesbar
    Public ReadOnly Property AutoIncValue() As Integer
        Get
            Return m_AutoIncValue
        End Get
    End Property

    ' Anzeige, ob Datenbank geöffnet ist
    Public ReadOnly Property IsOpen() As Boolean
        Get
            ' Datentyp bestimmen
            If m_DBType = DBTypes.SqlCeServerFile Or m_DBType = DBTypes.SqlCeServerDB Then
                ' SqlCe kann nur lokal und ohne IP-Server arbeiten, darf hier nie zur Anwendung kommen, da unbrauchbar
            ElseIf m_DBType = DBTypes.SQLiteDB Then
                ' herkömmliche Sqlite Datenbank
                If Not IsNothing(m_ConnSqlite) AndAlso m_ConnSqlite.State = ConnectionState.Open Then
                    ' Only an existing SQLite connection in the Open state counts. For the SqlCe
                    ' types the getter falls through and yields False.
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property

#End Region

#Region "DB Management"

    ' Neue Datenbank anlegen
    Public Sub NewDB()
        ' Only the SQLite type creates a file here. The other types do nothing.
        If m_DBType = DBTypes.SQLiteDB Then
            ' Sqlite-DB anlegen
            System.Data.SQLite.SQLiteConnection.CreateFile(m_DBFile)
        End If
    End Sub

    ' Datenbank öffnen
    Public Function OpenDB() As Boolean
        Try
            If m_DBType = DBTypes.SqlCeServerFile Then
                ' Sql-CE Datenbank, direkt über File (ohne Sql-Server, nur lokal)

            ElseIf m_DBType = DBTypes.SqlCeServerDB Then
                ' Sql-CE Datenbank über Understruktur via Sql-Server

            ElseIf m_DBType = DBTypes.SQLiteDB Then
                ' herkömmliche Sqlite Datenbank
                Dim ConnectStr As String = m_ConnStrSqlite
                ConnectStr = ConnectStr.Replace("%DBFILE%", m_DBFile)
                m_ConnSqlite = New SQLite.SQLiteConnection(ConnectStr)
                ' If Open throws, the error is shown and the function falls through to its default
                ' False. The SqlCe types also return False, but without a message.
                m_ConnSqlite.Open()
                Return True
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Connection Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End Try
    End Function

    ' Datenbank Schliessen
    Public Sub CloseDB()
        If m_DBType = DBTypes.SqlCeServerFile Then
            ' wird bei DataSet/DataTable automatisch geschlossen
        ElseIf m_DBType = DBTypes.SQLiteDB Then
            ' herkömmliche Sqlite Datenbank
            m_ConnSqlite.Close()
        End If
        ' Only the data set reference is cleared. DBDataView and DBTable keep their last values.
        m_DBDataSet = Nothing
    End Sub

#End Region

#Region "DB Datenzugriff"

    ' liest Daten aus einer bestimmten Tabelle über einen bestimmten SQL-Select-Befehl und
    ' speichert die Daten in die Propertys m_DataAdapter, DBDataSet und DBDataView einer Instanz
    Public Function LoadData(ByVal SQLstr As String, ByVal Tabelle As String) As Boolean
        ' The old view and data set are discarded before the Try. After a failed load, DBDataSet
        ' is an empty set and DBDataView is Nothing.
        m_DBDataView = Nothing
        m_DBDataSet = Nothing
        m_DBDataSet = New DataSet
        Try
            If m_DBType = DBTypes.SqlCeServerFile Or m_DBType = DBTypes.SqlCeServerDB Then
                ' SqlCE nicht implementiert
            ElseIf m_DBType = DBTypes.SQLiteDB Then
                ' herkömmliche Sqlite Datenbank
                If m_ConnSqlite.State = ConnectionState.Open Then
                    m_DataAdapterSqlite = New SQLite.SQLiteDataAdapter(SQLstr, m_ConnSqlite)
                    ' AddWithKey loads the primary key information with the rows.
                    ' SQLiteCommandBuilder needs it in UpdateData to generate UPDATE and DELETE
                    ' commands.
                    m_DataAdapterSqlite.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    ' Fill names the resulting table Tabelle, so the view and the table must be
                    ' looked up by the same name.
                    m_DataAdapterSqlite.Fill(m_DBDataSet, Tabelle)
                    m_DBDataView = New DataView(m_DBDataSet.Tables.Item(Tabelle))
                    m_DBTable = m_DBDataSet.Tables.Item(Tabelle)
                End If
            End If
            ' True is also returned when the connection is not open. In that case no table is
            ' loaded.
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Fehler beim Datenabruf", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Return False
        End Try
    End Function

    ' Updaten der zugehörigen Datenbanktabelle mit einem geänderten DataSet, alle Zeilen 
    ' müssen aus der Datenbank mit der gleichen SQL-Query wie hier geholt worden sein. 
    Public Function UpdateData(ByVal NewDataSet As DataSet, ByVal Tabelle As String, ByVal AdapterSql As System.Data.SQLite.SQLiteDataAdapter) As Boolean
        ' Command-Builder um die korrekten SQL-INSERT Befehle zu erstellen
        Dim builder As New System.Data.SQLite.SQLiteCommandBuilder(AdapterSql)
        ' The builder is bound to AdapterSql. It derives the INSERT, UPDATE and DELETE commands
        ' from the adapter's SelectCommand when Update runs.
        Try
            Using trans As System.Data.SQLite.SQLiteTransaction = m_ConnSqlite.BeginTransaction
                ' The brackets match the default DBIdentifier, so column names with spaces or
                ' reserved words are quoted. They must be set before Update builds its commands.
                builder.QuotePrefix = "["
                builder.QuoteSuffix = "]"
                ' Only rows whose RowState has changed are written.
                AdapterSql.Update(NewDataSet, Tabelle)
                ' All row changes are committed together. If Update throws, the Using block
                ' disposes the uncommitted transaction, which rolls back every row written so far.
                trans.Commit()
            End Using
            Return True
        Catch ex As Exception
            ' The error is shown and False tells the caller that nothing was saved.
            MessageBox.Show(ex.GetBaseException.Message)
            Return False
        End Try
    End Function

    ' führt einen SQL-Befehl wie z.B. einen Insert oder Update Befehl aus und gibt die Anzahl 
    ' der incl. der vorherigen Befehle geänderten Zeilen zurück, zwecks Konsistenzprüfung
    Public Function SQLQuery(ByVal SQLstr As String) As Integer
        If m_DBType = DBTypes.SqlCeServerFile Or m_DBType = DBTypes.SqlCeServerDB Then
            ' SqlCE kann nur lokal und ohne IP-Server arbeiten, darf hier nie zur Anwendung kommen, da unbrauchbar
        ElseIf m_DBType = DBTypes.SQLiteDB Then
            ' herkömmliche Sqlite Datenbank
            If m_ConnSqlite.State = ConnectionState.Open Then
                m_CommandSqlite = New SQLite.SQLiteCommand(SQLstr, m_ConnSqlite)
                Try
                    ' Returns -1 when the command fails. Returns 0 when the connection is not open
                    ' or the type is not SQLite, because the function value is never assigned
                    ' then.
                    SQLQuery = m_CommandSqlite.ExecuteNonQuery
                Catch ex As Exception
                    SQLQuery = -1
                End Try
            End If
        End If
    End Function

    ' führt ein SQL-Query-Befehl wie z.B. einen SELECT aus der nur eine einzelne Spalte 
    ' wie z.b. SELECT MAX(AutoId) FROM tblTest zurücklieft und erhält das Ergebnisobjekt
    Public Function SQLScalar(ByVal SQLstr As String) As Object
        ' The SqlCeServerFile branch returns Nothing. SqlCeServerDB reaches the final Else and
        ' returns -1.
        If m_DBType = DBTypes.SqlCeServerFile Then
        ElseIf m_DBType = DBTypes.SQLiteDB Then
            ' herkömmliche Sqlite Datenbank
            If m_ConnSqlite.State = ConnectionState.Open Then
                m_CommandSqlite = New SQLite.SQLiteCommand(SQLstr, m_ConnSqlite)
                Try
                    ' A query that returns no rows yields Nothing. An SQL NULL yields DBNull.
                    Return m_CommandSqlite.ExecuteScalar()
                Catch
                    ' A failure returns a boxed -1, which a caller cannot tell apart from a query
                    ' whose real result is -1.
                    Return -1
                End Try
            Else
                Return -1
            End If
        Else
            Return -1
        End If
    End Function

#End Region

#Region "DB Systemdaten"

    ' gibt die Namen der einzelnen Tabellen in der Datenbank zurück
    Public Function GetTableNames() As DataTable

        If m_DBType = DBTypes.SqlCeServerFile Or m_DBType = DBTypes.SqlCeServerDB Then
            ' SqlCE nicht unterstützt
            Return Nothing
        ElseIf m_DBType = DBTypes.SQLiteDB Then
            ' herkömmliche Sqlite Datenbank
            Return m_ConnSqlite.GetSchema("Tables")
        Else
            Return Nothing
        End If
    End Function

    ' gibt die Tabellen und Spaltennamen eines DataSet zurück also aller Spaltennamen und ihrer
    ' einzelnen Tabellen bezogen auf den Inhalt des Übergebenen DataSets in Form eines DataTable-Objektes
    ' wobei man auch einen Tabellen-Filter als Parameter übergeben kann, für nur eine einzige Tabelle (optional)
    Public Function GetColumnNames(Optional ByVal TableName As String = "") As DataTable
        Dim ds As DataTable = Nothing
        Dim res As String()

        ' Teilmenge von Restriktionen definieren, immer tabelle, Rest offen
        If TableName <> "" Then
            ' Tabellename als Filter-Kriterium benutzen
            res = {Nothing, Nothing, TableName, Nothing}
            ' TABLE_CATALOG, TABLE_OWNER, TABLE_NAME, COLUMN_NAME
        Else
            ' kein Filter, Spaltennamen der gesamten DB zurückgeben
            res = {Nothing, Nothing, Nothing, Nothing}
            ' TABLE_CATALOG, TABLE_OWNER, TABLE_NAME, COLUMN_NAME
        End If

        ' Daten abrufen
        If m_DBType = DBTypes.SqlCeServerFile Or m_DBType = DBTypes.SqlCeServerDB Then
            ' SqlCE nicht unterstützt
            Return Nothing
        ElseIf m_DBType = DBTypes.SQLiteDB Then
            ' herkömmliche Sqlite Datenbank
            ds = m_ConnSqlite.GetSchema("Columns", res)
        End If

        ' Ergebnis-View nach Position sortieren
        ds.DefaultView.Sort = "ORDINAL_POSITION ASC"

        ' The sort applies only to DefaultView. Iterating ds.Rows still gives the rows in schema
        ' order.
        Return ds
    End Function

#End Region

#Region "Helfer Funktionen"

    ' Gibt den nächsten fortlaufenden Wert einer AutoInc-Spalte zurück
    Public Function GetNextAutoInc(ByVal FieldName As String, ByVal TableName As String) As Long
        ' MAX-Wert aus DB
        Dim qry As String = "SELECT MAX(" & FieldName & ") FROM " & TableName
        ' FieldName and TableName are inserted into the SQL unquoted, so names with spaces must
        ' bring their own brackets. When the connection is closed, 0 is returned.
        If m_DBType = DBTypes.SQLiteDB Then
            ' herkömmliche Sqlite Datenbank
            If m_ConnSqlite.State = ConnectionState.Open Then
                m_CommandSqlite = New SQLite.SQLiteCommand(qry, m_ConnSqlite)
                Try
                    ' On an empty table MAX returns NULL. CLng on DBNull throws, and the Catch
                    ' returns 1 as the first value. For example, a MAX of 41 gives 42.
                    Return CLng(m_CommandSqlite.ExecuteScalar()) + 1
                Catch
                    Return 1
                End Try
            End If
        End If
    End Function

#End Region


End Class
