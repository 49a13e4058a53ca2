' Stand-in du client SAP Business One : connecte la société, charge le module et lit les commandes tapées.
Module SBOClient

    Sub Main(ByVal args() As String)
        Dim cie As New SAPbobsCOM.Company With {.CompanyDB = args(0), .Server = "localhost"}
        cie.Connect()
        Dim app As New SAPbouiCOM.Application(cie)
        Dim addOn As New prjImpressionAnalyses.DllEntry(app)

        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim w() As String = line.Split(" "c)
            Try
                Select Case w(0)
                    Case "menu" : app.ActivateMenuItem(w(1))
                    Case "open" : app.OpenForm(w(1), w(2))
                    Case "click" : app.Forms.ActiveForm.Items.Item(w(1)).Click()
                    Case "set" : app.Forms.ActiveForm.Items.Item(w(1)).Specific.DataTable.SetValue(w(2), CInt(w(3)), String.Join(" ", w.Skip(4)))
                    Case "show" : Show(app.Forms.ActiveForm)
                    Case "" 
                    Case Else : Throw New Exception("commande inconnue : " & w(0))
                End Select
            Catch ex As Exception
                Console.WriteLine("Erreur : " & ex.Message)
            End Try
            line = Console.ReadLine()
        End While
    End Sub

    Private Sub Show(ByVal f As SAPbouiCOM.Form)
        Console.WriteLine("Formulaire " & f.UniqueID & " (" & f.TypeEx & ") " & f.Title)
        For Each it As SAPbouiCOM.Item In f.Items
            If TypeOf it.Specific Is SAPbouiCOM.Button Then
                Console.WriteLine("  [" & it.UniqueID & "] " & it.Specific.Caption)
                Continue For
            End If
            Dim dt As SAPbouiCOM.DataTable = it.Specific.DataTable
            Console.WriteLine("  Grille " & it.UniqueID & " : " & String.Join(" | ", dt.Columns.Cast(Of Data.DataColumn).Select(Function(c) c.ColumnName)))
            For r As Integer = 0 To dt.Rows.Count - 1
                Console.WriteLine("    " & r & " : " & String.Join(" | ", dt.Rows(r).ItemArray))
            Next
        Next
    End Sub

End Module
