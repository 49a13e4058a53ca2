''' <summary>
''' Détail de lot (65053) : bouton d'impression du certificat du lot
''' </summary>
''' <remarks></remarks>
Public Class frmDetailLot

    ''' <summary>
    ''' When the batch detail form loads, adds a Certificat button beside button 2; pressing it
    ''' passes the batch number and item code from the form's first OBTN row, with an empty middle
    ''' argument, to PrintStdCertif.
    ''' </summary>
    Public Shared Sub DetailLot_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        If pEvent.BeforeAction Then Exit Sub

        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then
            frmDocument.AddButton(oForm, "IXV_CERT", "Certificat")
        ElseIf pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "IXV_CERT" Then
            Dim ds As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("OBTN")
            PrintStdCertif(ds.GetValue("DistNumber", 0), "", ds.GetValue("ItemCode", 0))
        End If
    End Sub

End Class
