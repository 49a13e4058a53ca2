' Stand-ins des bibliothèques IXVINOR (outils SAP, objets, interface Crystal Reports) et du moteur Crystal Reports.
' Un rapport est un fichier texte : un nom de paramètre par ligne ; un fichier vide est un rapport blanc.
Namespace IXVINOR_SBOClass
    Public Class SBOTools
        Public SQLLogin As String = "sa"
        Public SQLPassword As String = ""
        Private App As SAPbouiCOM.Application
        Private Cie As SAPbobsCOM.Company

        Public Class MenuStrings
        End Class

        Public Class FormStrings
        End Class

        ''' <summary>Application et société connectées, données par le DllEntry</summary>
        Public Sub SetApplication(ByVal pApp As SAPbouiCOM.Application, ByVal pCompany As SAPbobsCOM.Company)
            App = pApp
            Cie = pCompany
        End Sub

        Public Function UDTExists(ByVal pTable As String) As Boolean
            Return Cie.Query("SELECT 1 FROM OUTB WHERE TableName=@p0", pTable).Rows.Count > 0
        End Function

        Public Function UDFExists(ByVal pTable As String, ByVal pField As String) As Boolean
            Return Cie.Query("SELECT 1 FROM CUFD WHERE TableID=@p0 AND AliasID=@p1", "@" & pTable, pField).Rows.Count > 0
        End Function

        Public Function FormExists(ByVal pFormUID As String) As Boolean
            Return App.Forms.Item(pFormUID) IsNot Nothing
        End Function
    End Class
End Namespace

Namespace IXVINOR_ClassLib
    Public Class Objets
        ''' <summary>Chaîne prête pour un littéral SQL (quotes doublées)</summary>
        Public Shared Function StrClean(ByVal pStr As String, ByVal pOption As Boolean) As String
            Return pStr.Replace("'", "''")
        End Function
    End Class
End Namespace

Namespace IXVINOR_CrystalInterface
    Public Interface ICrystalDefinition
        Function loadreport(ByVal pFile As String) As ICrystalReport

        Interface ICrystalReport
            ReadOnly Property Params As List(Of String)
            WriteOnly Property ParamValue(ByVal pName As String) As Object
            Sub setTrustedLogon(ByVal pServer As String, ByVal pDatabase As String, ByVal pTrusted As Boolean)
            Sub setLogon(ByVal pServer As String, ByVal pDatabase As String, ByVal pLogin As String, ByVal pPassword As String)
            Sub Preview()
            Sub ExportToFile(ByVal pFile As String)
            Sub Dispose()
        End Interface
    End Interface
End Namespace

Namespace IXVINOR_CrystalTools
    Public Class Tools
        Implements IXVINOR_CrystalInterface.ICrystalDefinition

        Public Shared Function getCrystalTools(ByVal pAppName As String) As IXVINOR_CrystalInterface.ICrystalDefinition
            Return New Tools
        End Function

        Public Function loadreport(ByVal pFile As String) As IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport Implements IXVINOR_CrystalInterface.ICrystalDefinition.loadreport
            Dim r As New Report With {.File = pFile}
            r.Params.AddRange(IO.File.ReadAllLines(pFile).Where(Function(l) l.Trim <> ""))
            Return r
        End Function
    End Class

    Public Class Report
        Implements IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport
        Friend File As String
        Private Database As String
        Private Values As New Hashtable

        Public ReadOnly Property Params As New List(Of String) Implements IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport.Params

        Public WriteOnly Property ParamValue(ByVal pName As String) As Object Implements IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport.ParamValue
            Set(ByVal value As Object)
                Values(pName) = value
            End Set
        End Property

        Public Sub setTrustedLogon(ByVal pServer As String, ByVal pDatabase As String, ByVal pTrusted As Boolean) Implements IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport.setTrustedLogon
            Database = pDatabase
        End Sub

        Public Sub setLogon(ByVal pServer As String, ByVal pDatabase As String, ByVal pLogin As String, ByVal pPassword As String) Implements IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport.setLogon
            Database = pDatabase
        End Sub

        Private Function Text() As String
            Return "Rapport " & File & " (base " & Database & ")" & String.Concat(Params.Select(Function(p) vbLf & "  " & p & " = " & CStr(Values(p))))
        End Function

        Public Sub Preview() Implements IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport.Preview
            Console.WriteLine("Aperçu : " & Text())
        End Sub

        Public Sub ExportToFile(ByVal pFile As String) Implements IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport.ExportToFile
            IO.File.WriteAllText(pFile, Text())
        End Sub

        Public Sub Dispose() Implements IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport.Dispose
        End Sub
    End Class
End Namespace
