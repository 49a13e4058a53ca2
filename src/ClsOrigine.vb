''' <summary>
''' Formulaire de paramétrage des origines (IXVINOR_PrOrig) : aucun formulaire de ce module ne l'ouvre
''' </summary>
''' <remarks></remarks>
Public Class ClsOrigine

    Public Shared Sub ItemEvents(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
    End Sub

End Class
