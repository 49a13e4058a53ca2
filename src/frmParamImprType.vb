''' <summary>
''' Formulaire des types d'impression (@IXVINOR_BBA_IMPRTYPE)
''' </summary>
''' <remarks></remarks>
Public Class frmParamImprType

    ''' <summary>
    ''' Edits the print type user table in a single grid form. Load brings an open instance to the
    ''' front, or else builds the form with its grid on DataTable DT and its OK button 1, then fills
    ''' the grid. ItemEvent saves each named row through SaveLine and reloads. SaveLine and NextCode
    ''' also serve FrmPartenaires: a row is updated when its Code exists, otherwise it is added
    ''' under the next numeric code.
    ''' </summary>
    Private Const FormType As String = "IXVINOR_ParamImprType"
    Private Const Table As String = "IXVINOR_BBA_IMPRTYPE"
    Private Const SqlTypes As String = "SELECT Code, Name, U_Type AS Type, U_Caract AS Caract, U_UsePartReport AS UsePartReport, U_StdReport AS StdReport, U_RDRReport AS RDRReport, U_DLNReport AS DLNReport FROM [@IXVINOR_BBA_IMPRTYPE]"

    Public Shared Sub Load()
        ' The form type also serves as the form's unique ID, which is what lets this check find
        ' the single instance.
        If SBOTools.FormExists(FormType) Then
            SBOforms.Item(FormType).Select()
            Exit Sub
        End If

        Dim oForm As SAPbouiCOM.Form = SBOforms.Add(FormType, SAPbouiCOM.BoFormTypes.ft_Sizable, -1)
        oForm.Title = "Paramètres d'impressions"
        oForm.Items.Add("GRD", SAPbouiCOM.BoFormItemTypes.it_GRID).Specific.DataTable = oForm.DataSources.DataTables.Add("DT")
        oForm.Items.Add("1", SAPbouiCOM.BoFormItemTypes.it_BUTTON).Specific.Caption = "OK"
        LoadGrid(oForm)
    End Sub

    'Types d'impression et une ligne vide pour un nouveau type
    Private Shared Sub LoadGrid(ByVal oForm As SAPbouiCOM.Form)
        Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DT")
        dt.ExecuteQuery(SqlTypes)
        ' The blank last row is where a new type is typed; its empty Code makes SaveLine add it
        ' rather than update.
        dt.Rows.Add()
    End Sub

    Public Shared Sub ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        If pEvent.BeforeAction OrElse pEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED OrElse pEvent.ItemUID <> "1" Then Exit Sub

        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim dt As SAPbouiCOM.DataTable = oForm.DataSources.DataTables.Item("DT")

        For i As Integer = 0 To dt.Rows.Count - 1
            If dt.GetValue("Name", i) = "" Then Continue For 'Ligne sans nom : non enregistrée

            Dim values As New Hashtable
            For Each col As String In {"Type", "Caract", "UsePartReport", "StdReport", "RDRReport", "DLNReport"}
                values("U_" & col) = dt.GetValue(col, i)
            Next
            SaveLine(Table, dt.GetValue("Code", i), dt.GetValue("Name", i), values)
        Next

        LoadGrid(oForm)
    End Sub

    ''' <summary>
    ''' Enregistre une ligne d'une table utilisateur : mise à jour de son code, sinon ajout sous un nouveau code (nom par défaut : le code)
    ''' </summary>
    Friend Shared Sub SaveLine(ByVal pTable As String, ByVal pCode As String, ByVal pName As String, ByVal pValues As Hashtable)
        Dim ut As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item(pTable)
        Dim known As Boolean = ut.GetByKey(pCode)

        If Not known Then ut.Code = NextCode(pTable)
        ' Only Nothing falls back to the code; an empty string is stored as the name.
        ut.Name = If(pName, ut.Code)
        For Each v As DictionaryEntry In pValues
            ut.UserFields.Fields.Item(v.Key).Value = v.Value
        Next
        ' A failed Add or Update is only reported in the status bar, and both callers go on with
        ' their next row.
        If If(known, ut.Update, ut.Add) <> 0 Then SBOapp.SetStatusBarMessage(AppName & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium)
    End Sub

    ''' <summary>
    ''' Code suivant le plus grand code numérique d'une table utilisateur
    ''' </summary>
    Private Shared Function NextCode(ByVal pTable As String) As String
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim n As Integer = 0

        rs.DoQuery("SELECT Code FROM [@" & pTable & "]")
        While Not rs.EoF
            ' Val keeps the leading number and gives 0 for text, so codes 1, 2, 10 and A give 11,
            ' and an empty table gives 1.
            n = Math.Max(n, CInt(Val(rs.Fields.Item(0).Value)))
            rs.MoveNext()
        End While
        Return (n + 1).ToString
    End Function

End Class
