''' <summary>
''' Commandes clients (139) et livraisons (140) : bouton d'impression des certificats
''' </summary>
''' <remarks></remarks>
Public Class frmDocument

    ''' <summary>
    ''' Adds a Certificats button when an order or delivery form loads; pressing it sends the object
    ''' type, DocEntry and CardCode to PrintDocCertif. AddButton also serves the partner and batch
    ''' forms.
    ''' </summary>
    Public Shared Sub Document_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        If pEvent.BeforeAction Then Exit Sub

        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_LOAD Then
            AddButton(oForm, "IXV_CERT", "Certificats")
        ElseIf pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "IXV_CERT" Then
            ' Any form type other than 139 is read as a delivery, using ODLN and 15.
            Dim ds As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item(IIf(pEvent.FormTypeEx = "139", "ORDR", "ODLN"))
            PrintDocCertif(IIf(pEvent.FormTypeEx = "139", 17, 15), ds.GetValue("DocEntry", 0), ds.GetValue("CardCode", 0))
        End If
    End Sub

    ''' <summary>
    ''' Ajoute un bouton à droite du bouton "2" (Annuler)
    ''' </summary>
    Friend Shared Sub AddButton(ByVal oForm As SAPbouiCOM.Form, ByVal pUID As String, ByVal pCaption As String)
        Dim btn2 As SAPbouiCOM.Item = oForm.Items.Item("2")
        Dim oItem As SAPbouiCOM.Item = oForm.Items.Add(pUID, SAPbouiCOM.BoFormItemTypes.it_BUTTON)
        ' E.g. button 2 at Left 75 with Width 65 puts the new button at Left 145.
        oItem.Left = btn2.Left + btn2.Width + 5
        oItem.Top = btn2.Top
        oItem.Specific.Caption = pCaption
    End Sub

End Class
