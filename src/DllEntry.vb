''' <summary>
''' Point d'entrée du module, appelé par SAP Business One avec l'application connectée
''' </summary>
''' <remarks></remarks>
Public Class DllEntry

    ''' <summary>
    ''' Stores the client application, its DI company, its forms and the assembly folder in shared
    ''' variables, and runs CheckInstall behind a splash window. It then builds the
    ''' ImpressionAnalyse menus and routes menu, item and form-data events to that one instance.
    ''' </summary>
    Public Sub New(ByVal pApplication As SAPbouiCOM.Application)
        SBOapp = pApplication
        SBOcomp = SBOapp.Company.GetDICompany()
        SBOforms = SBOapp.Forms
        AppPath = IO.Path.GetDirectoryName(GetType(DllEntry).Assembly.Location)
        SBOTools.SetApplication(SBOapp, SBOcomp)

        If fSplash Is Nothing Then fSplash = New frmMessageBulle
        fSplash.Show()
        fSplash.SetInfos("Initialisation de " & AppName & "...")
        CheckInstall()

        Dim impAna As New ImpressionAnalyse()
        impAna.InitMenu()
        AddHandler SBOapp.MenuEvent, AddressOf impAna.MenuEvents
        AddHandler SBOapp.ItemEvent, AddressOf impAna.ItemEvents
        AddHandler SBOapp.FormDataEvent, AddressOf impAna.FormDataEvents

        fSplash.Close()
        fSplash = Nothing
    End Sub

End Class
