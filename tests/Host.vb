''' <summary>
''' Hôte de test : une société neuve, le module démarré par DllEntry comme le fait le client SAP
''' </summary>
Public Module Host
    Public Dir As String
    Private Buffer As IO.StringWriter
    Private Out As IO.TextWriter

    Public Function Start() As SAPbouiCOM.Application
        Dir = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(Dir)
        Buffer = New IO.StringWriter
        Out = IO.TextWriter.Synchronized(Buffer)
        Console.SetOut(Out)
        Dim cie As New SAPbobsCOM.Company With {.CompanyDB = Dir & "/co.db"}
        cie.Connect()
        Dim app As New SAPbouiCOM.Application(cie)
        Dim addOn As New DllEntry(app)
        Return app
    End Function

    ''' <summary>
    ''' Articles (I1 : propriété 3), lots, partenaires, commandes, livraison, types d'impression et rapports.
    ''' Les types sont rangés pour qu'une règle de choix fausse prenne un autre rapport.
    ''' </summary>
    Public Function Seed() As SAPbouiCOM.Application
        Dim app As SAPbouiCOM.Application = Start()
        For Each rpt As String In {"x", "std", "std13", "rdr13", "dln", "part"}
            IO.File.WriteAllText(Dir & "/" & rpt & ".rpt", "BatchNum" & vbLf & "ItemCode" & vbLf & "CardCode" & vbLf & "DocEntry" & vbLf & "NbCarItem")
        Next
        Rows(("INSERT INTO OITM (ItemCode, ItemName, QryGroup3) VALUES ('I1', 'Vin rouge', 'Y'), ('I2', 'Vin blanc', 'N');" &
            "INSERT INTO OCRD VALUES ('C001', 'Client 1', 'A', NULL), ('C002', 'Client 2', NULL, NULL);" &
            "INSERT INTO OBTN VALUES (1, 'I1', 'L1'), (2, 'I2', 'L2');" &
            "INSERT INTO ORDR VALUES (1, 101, 'C001'), (2, 102, 'C002'), (3, 103, 'C001');" &
            "INSERT INTO ODLN VALUES (1, 201, 'C001');" &
            "INSERT INTO IBT1_Link VALUES ('I1', 'L1', 2, 17, 1, 5), ('I2', 'L2', 2, 17, 1, 3), ('I1', 'L1', 2, 17, 2, 5), ('I1', 'L1', 1, 15, 1, 5);" &
            "INSERT INTO [@IXVINOR_BBAPARAMS] VALUES ('1', '1', 40);" &
            "INSERT INTO [@IXVINOR_PARAMIMP] VALUES ('1', '1', 'X', 'Y');" &
            "INSERT INTO [@IXVINOR_BBA_IMPRTYPE] (Code, Name, U_Type, U_Caract, U_UsePartReport, U_StdReport, U_RDRReport, U_DLNReport) VALUES " &
            "('1', 'Texte', 'ANA', 'x', 'N', '$/x.rpt', '$/x.rpt', '$/x.rpt'), ('2', 'Groupes', 'ANA', '1,3', 'Y', '$/std13.rpt', '$/rdr13.rpt', ''), ('3', 'Tous', 'ANA', '*', 'N', '$/std.rpt', '', '$/dln.rpt')").Replace("$", Dir))
        Return app
    End Function

    ''' <summary>Les lignes d'une requête : valeurs séparées par |, lignes par ;</summary>
    Public Function Rows(ByVal pSql As String) As String
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim l As New List(Of String)
        rs.DoQuery(pSql)
        While Not rs.EoF
            l.Add(String.Join("|", rs.Fields.Values.Cast(Of SAPbobsCOM.Field).Select(Function(f) f.Value)))
            rs.MoveNext()
        End While
        Return String.Join(";", l)
    End Function

    Public Function Output() As String
        SyncLock Out
            Return Buffer.ToString
        End SyncLock
    End Function

    ''' <summary>Attend qu'une impression en arrière-plan paraisse (10 s au plus)</summary>
    Public Function WaitFor(ByVal pText As String) As Boolean
        Dim limit As Date = Now.AddSeconds(10)
        While Not Output.Contains(pText)
            If Now > limit Then Return False
            Threading.Thread.Sleep(50)
        End While
        Return True
    End Function

    ''' <summary>Le texte d'un rapport rempli</summary>
    Public Function Printed(ByVal pRpt As String, ByVal pBatch As String, ByVal pItem As String, ByVal pCard As String, ByVal pDocEntry As String) As String
        Return "Rapport " & Dir & "/" & pRpt & ".rpt (base " & Dir & "/co.db)" & vbLf & "  BatchNum = " & pBatch & vbLf & "  ItemCode = " & pItem & vbLf & "  CardCode = " & pCard & vbLf & "  DocEntry = " & pDocEntry & vbLf & "  NbCarItem = 40"
    End Function
End Module

''' <summary>
''' Chaque test rend la console au lanceur de tests
''' </summary>
Public MustInherit Class HostTest
    Implements IDisposable
    Private ReadOnly RunnerOut As IO.TextWriter = Console.Out

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(RunnerOut)
    End Sub
End Class
