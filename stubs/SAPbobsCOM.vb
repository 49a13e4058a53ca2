' Stand-in de l'API DI de SAP Business One (SAPbobsCOM) : la base société est un fichier SQLite.
Imports Mono.Data.Sqlite

Namespace SAPbobsCOM
    Public Enum BoObjectTypes
        oUserFields = 152
        oUserTables = 153
        BoRecordset = 300
    End Enum
    Public Enum BoFieldTypes
        db_Alpha
        db_Memo
    End Enum
    Public Enum BoFldSubTypes
        st_Link = 66
    End Enum
    Public Enum BoUTBTableType
        bott_NoObject
    End Enum

    Public Class Company
        Public CompanyDB, Server As String
        Public UseTrusted As Boolean
        Public UserTables As New UserTables With {.Cie = Me}
        Friend Changed As Boolean
        Private Conn As SqliteConnection
        Private LastError As String = ""

        ''' <summary>
        ''' Opens or creates the SQLite file named by CompanyDB and fills a new file from the
        ''' embedded company.sql; Server and UseTrusted are ignored, whereas the DI API logs on to a
        ''' database server.
        ''' </summary>
        Public Function Connect() As Integer
            Dim isNew As Boolean = Not IO.File.Exists(CompanyDB)
            Conn = New SqliteConnection("Data Source=" & CompanyDB)
            Conn.Open()
            If Not isNew Then Return 0
            Return Exec(New IO.StreamReader(GetType(Company).Assembly.GetManifestResourceStream("company.sql")).ReadToEnd)
        End Function

        Public Function GetBusinessObject(ByVal pType As BoObjectTypes) As Object
            Dim o As DIObject
            Select Case pType
                Case BoObjectTypes.oUserTables : o = New UserTablesMD
                Case BoObjectTypes.oUserFields : o = New UserFieldsMD
                ' Any other type gives a Recordset here, whereas the DI API returns the object
                ' that was asked for.
                Case Else : o = New Recordset
            End Select
            o.Cie = Me
            Return o
        End Function

        Public Function GetLastErrorDescription() As String
            Return LastError
        End Function

        Private Function Command(ByVal pSql As String, ByVal pValues() As Object) As SqliteCommand
            'Dialecte SQL Server -> SQLite
            pSql = Text.RegularExpressions.Regex.Replace(Text.RegularExpressions.Regex.Replace(pSql, "(?i)\bisnull\(", "ifnull("), "(?i)\blen\(", "length(")
            Dim cmd As New SqliteCommand(pSql, Conn)
            For i As Integer = 0 To pValues.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, pValues(i))
            Next
            Return cmd
        End Function

        Friend Function Query(ByVal pSql As String, ByVal ParamArray pValues() As Object) As Data.DataTable
            Query = New Data.DataTable
            Call New SqliteDataAdapter(Command(pSql, pValues)).Fill(Query)
        End Function

        ''' <summary>Exécute une écriture : 0 si elle réussit, sinon -1 et le message pour GetLastErrorDescription</summary>
        Friend Function Exec(ByVal pSql As String, ByVal ParamArray pValues() As Object) As Integer
            Try
                Command(pSql, pValues).ExecuteNonQuery()
                Return 0
            Catch ex As Exception
                LastError = ex.Message
                ' Every failure returns -1 here, whereas the DI API returns an error code specific
                ' to the failure.
                Return -1
            End Try
        End Function
    End Class

    Public MustInherit Class DIObject
        Friend Cie As Company
    End Class

    Public Class Field
        Public Value As Object
    End Class

    ''' <summary>Champs par nom (sans casse) ou par position</summary>
    Public Class Fields
        Inherits Collections.Specialized.OrderedDictionary
        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class

    Public Class Recordset
        Inherits DIObject
        Public Fields As New Fields
        Private Rows As Data.DataTable
        Private Pos As Integer

        Public Sub DoQuery(ByVal QueryStr As String)
            Rows = Cie.Query(QueryStr)
            Pos = -1
            MoveNext()
        End Sub

        Public ReadOnly Property EoF As Boolean
            Get
                Return Pos >= Rows.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            Pos += 1
            Fields.Clear()
            If EoF Then Exit Sub
            For Each c As Data.DataColumn In Rows.Columns
                Dim v As Object = Rows.Rows(Pos)(c)
                Fields.Add(c.ColumnName, New Field With {.Value = If(IsDBNull(v), "", v)})
            Next
        End Sub
    End Class

    Public Class UserTablesMD
        Inherits DIObject
        Public TableName, TableDescription As String
        Public TableType As BoUTBTableType

        Public Function Add() As Integer
            Dim r As Integer = Cie.Exec("CREATE TABLE [@" & TableName & "] (Code TEXT PRIMARY KEY, Name TEXT)")
            If r = 0 Then r = Cie.Exec("INSERT INTO OUTB VALUES (@p0, @p1, @p2)", TableName, TableDescription, TableType)
            Cie.Changed = Cie.Changed Or r = 0
            Return r
        End Function
    End Class

    ''' <summary>Valeurs valides : Value et Description décrivent la ligne courante, Add() en ouvre une nouvelle</summary>
    Public Class ValidValues
        Public Value, Description As String
        Friend Lines As New List(Of String())
        Public Sub Add()
            Lines.Add({Value, Description})
            Value = ""
            Description = ""
        End Sub
    End Class

    Public Class UserFieldsMD
        Inherits DIObject
        Public TableName, Name, Description As String
        Public Type As BoFieldTypes
        Public SubType As BoFldSubTypes
        Public Size As Integer
        Public ValidValues As New ValidValues

        Public Function Add() As Integer
            Dim tbl As String = "@" & TableName
            Dim id As Integer = Cie.Query("SELECT * FROM CUFD WHERE TableID=@p0", tbl).Rows.Count
            ' Every field becomes a TEXT column, and Type, SubType and Size are only written to
            ' CUFD, unlike the DI API, which creates a column of that type and size.
            Dim r As Integer = Cie.Exec("ALTER TABLE [" & tbl & "] ADD COLUMN [U_" & Name & "] TEXT")
            If r = 0 Then r = Cie.Exec("INSERT INTO CUFD VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", tbl, id, Name, Description, Type.ToString, Size)
            If ValidValues.Value <> "" Then ValidValues.Add()
            For i As Integer = 0 To ValidValues.Lines.Count - 1
                If r = 0 Then r = Cie.Exec("INSERT INTO UFD1 VALUES (@p0, @p1, @p2, @p3, @p4)", tbl, id, i, ValidValues.Lines(i)(0), ValidValues.Lines(i)(1))
            Next
            Cie.Changed = Cie.Changed Or r = 0
            Return r
        End Function
    End Class

    Public Class UserFields
        Public Fields As New Fields
    End Class

    Public Class UserTables
        Friend Cie As Company
        Default Public ReadOnly Property Item(ByVal TableName As String) As UserTable
            Get
                Dim t As New UserTable With {.Cie = Cie, .Table = "[@" & TableName & "]"}
                For Each c As Data.DataColumn In Cie.Query("SELECT * FROM " & t.Table & " WHERE 0").Columns
                    If c.ColumnName.StartsWith("U_") Then t.UserFields.Fields.Add(c.ColumnName, New Field With {.Value = ""})
                Next
                Return t
            End Get
        End Property
    End Class

    ''' <summary>Une ligne d'une table utilisateur</summary>
    Public Class UserTable
        Inherits DIObject
        Friend Table As String
        Public Code, Name As String
        Public UserFields As New UserFields

        Private Function Values() As Object()
            Dim v As New List(Of Object) From {Code, Name}
            For Each f As DictionaryEntry In UserFields.Fields
                v.Add(f.Value.Value)
            Next
            Return v.ToArray
        End Function

        Private Function Names(ByVal pFormat As String) As String
            Names = ""
            Dim i As Integer = 2
            For Each k As String In UserFields.Fields.Keys
                Names &= String.Format(pFormat, k, i)
                i += 1
            Next
        End Function

        Public Function GetByKey(ByVal pCode As String) As Boolean
            Dim t As Data.DataTable = Cie.Query("SELECT * FROM " & Table & " WHERE Code=@p0", pCode)
            If t.Rows.Count = 0 Then Return False
            Code = t.Rows(0)("Code")
            Name = t.Rows(0)("Name").ToString
            For Each f As DictionaryEntry In UserFields.Fields
                f.Value.Value = t.Rows(0)(f.Key).ToString
            Next
            Return True
        End Function

        Public Function Add() As Integer
            Return Cie.Exec("INSERT INTO " & Table & " (Code, Name" & Names(", [{0}]") & ") VALUES (@p0, @p1" & Names(", @p{1}") & ")", Values)
        End Function

        Public Function Update() As Integer
            Return Cie.Exec("UPDATE " & Table & " SET Name=@p1" & Names(", [{0}]=@p{1}") & " WHERE Code=@p0", Values)
        End Function
    End Class
End Namespace
