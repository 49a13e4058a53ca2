''' <summary>
''' Partenaires (134) : rapports propres au partenaire pour les types d'impression qui les autorisent (@IXVINOR_BBA_IMPRPART)
''' </summary>
''' <remarks></remarks>
Public Class FrmPartenaires

    ''' <summary>
    ''' Adds a print button and a grid to the business partner form. The grid is backed by the
    ''' DataTable IXV_DT, created at load, and lists each print type that allows partner reports
    ''' together with this partner's reports for it. The print button fills it from both user
    ''' tables. Button 1 writes the filled rows back through frmParamImprType.SaveLine, then reloads
    ''' the grid.
    ''' </summary>
    Private Const Table As String = "IXVINOR_BBA_IMPRPART"
    ''' <summary>
    ''' Grid column names; with the U_ prefix they are also the user field names in the partner
    ''' table, both when loading and when saving.
    ''' </summary>
    Private Shared ReadOnly Reports() As String = {"StdReport", "RDRReport", "DLNReport"}

    Public Shared Sub FrmPartenaires_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        If pEvent.BeforeAction Then Exit Sub

        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then
            frmDocument.AddButton(oForm, "IXV_IMPR", "Impressions")
            Dim oItem As SAPbouiCOM.Item = oForm.Items.Add("IXV_GRD", SAPbouiCOM.BoFormItemTypes.it_GRID)
            oItem.Specific.DataTable = oForm.DataSources.DataTables.Add("IXV_DT")
        ElseIf pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "IXV_IMPR" Then
            LoadGrid(oForm)
        ElseIf pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "1" Then
            ' If the grid was never loaded, its DataTable has no rows and this save writes
            ' nothing.
            SaveGrid(oForm)
        End If
    End Sub

    Private Shared Function CardCode(ByVal oForm As SAPbouiCOM.Form) As String
        Return oForm.DataSources.DBDataSources.Item("OCRD").GetValue("CardCode", 0)
    End Function

    'Une ligne par type d'impression autorisant un rapport partenaire, avec les rapports de ce partenaire
    Private Shared Sub LoadGrid(ByVal oForm As SAPbouiCOM.Form)
        Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("IXV_DT")
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' The blank report and Code columns only reserve cells that the loop below fills from
        ' matching partner lines.
        dt.ExecuteQuery("SELECT Name AS Type, '' AS StdReport, '' AS RDRReport, '' AS DLNReport, '' AS Code FROM [@IXVINOR_BBA_IMPRTYPE] WHERE U_UsePartReport='Y'")
        rs.DoQuery("SELECT Code, U_Type, U_CardCode, U_StdReport, U_RDRReport, U_DLNReport FROM [@IXVINOR_BBA_IMPRPART]")
        While Not rs.EoF
            For i As Integer = 0 To dt.Rows.Count - 1
                ' All partner lines are read and filtered here, and when several match the same
                ' partner and type, the last one read wins; e.g. a line with Code 3, U_Type
                ' Certificat and U_CardCode C001 puts Code 3 on the Certificat row of partner
                ' C001.
                If rs.Fields.Item("U_CardCode").Value = CardCode(oForm) AndAlso rs.Fields.Item("U_Type").Value = dt.GetValue("Type", i) Then
                    dt.SetValue("Code", i, rs.Fields.Item("Code").Value)
                    For Each col As String In Reports
                        dt.SetValue(col, i, rs.Fields.Item("U_" & col).Value)
                    Next
                End If
            Next
            rs.MoveNext()
        End While
    End Sub

    'Enregistrement des lignes qui portent un rapport
    Private Shared Sub SaveGrid(ByVal oForm As SAPbouiCOM.Form)
        Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("IXV_DT")

        For i As Integer = 0 To dt.Rows.Count - 1
            If dt.GetValue("StdReport", i) & dt.GetValue("RDRReport", i) & dt.GetValue("DLNReport", i) = "" Then Continue For

            Dim values As New Hashtable From {{"U_Type", dt.GetValue("Type", i)}, {"U_CardCode", CardCode(oForm)}}
            For Each col As String In Reports
                values("U_" & col) = dt.GetValue(col, i)
            Next
            ' An empty Code makes SaveLine add a line under the next numeric code, and Nothing as
            ' the name stores that code as Name.
            frmParamImprType.SaveLine(Table, dt.GetValue("Code", i), Nothing, values)
        Next

        LoadGrid(oForm)
    End Sub

End Class
