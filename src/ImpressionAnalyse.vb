Imports System.Threading

Public Class ImpressionAnalyse

    ''' <summary>
    ''' Tools module for SAP manipulation (IXVINOR)
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared SBOTools As New IXVINOR_SBOClass.SBOTools


    Public Shared SBOMenuStrings As New IXVINOR_SBOClass.SBOTools.MenuStrings
    Public Shared SBOFormStrings As New IXVINOR_SBOClass.SBOTools.FormStrings

    Public Const AppName As String = "BusinessOne_BA Impressions"
    Public Shared CrystalLibTools As IXVINOR_CrystalInterface.ICrystalDefinition
    Public Const HfrmMsgBulle As Integer = 30 'Hauteur du formulaire Message de type bulle

    Public Const VueImpression As String = "SELECT T0.U_UsePartReport 'UsePart',T0.Name as Impression,T0.U_Caract 'Caract',  case when isnull(cast(T1.U_StdReport AS varchar(8000)),'' )='' then 'STD' else 'SPE' end As Def, " & vbCrLf & _
        "'STD' as 'Type',   " & vbCrLf & _
        "CASE when isnull(cast(T1.U_StdReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_StdReport AS varchar(8000)),'' ) else isnull(cast(T0.U_StdReport AS varchar(8000)),'' ) end as 'RPT' " & vbCrLf & _
        "FROM [@IXVINOR_BBA_IMPRTYPE]  T0  " & vbCrLf & _
        "Left JOIN [@IXVINOR_BBA_IMPRPART]  T1 ON T0.U_UsePartReport='Y'and T0.NAME = T1.U_Type and T1.U_CardCode='@CardCode' " & vbCrLf & _
        "Where T0.U_Type='ANA' " & vbCrLf & _
        "union all " & vbCrLf & _
        "SELECT T0.U_UsePartReport 'UsePart',T0.Name as impression,T0.U_Caract,  case when isnull(cast(T1.U_RDRReport AS varchar(8000)),'' )='' then 'STD' else 'SPE' end As Définition, " & vbCrLf & _
        "'RDR' as Rapport,   " & vbCrLf & _
        "CASE when isnull(cast(T1.U_RDRReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_RDRReport AS varchar(8000)),'' ) else isnull(cast(T0.U_RDRReport AS varchar(8000)),'' ) end as 'Modèle RPT' " & vbCrLf & _
        "FROM [@IXVINOR_BBA_IMPRTYPE]  T0  " & vbCrLf & _
        "Left JOIN [@IXVINOR_BBA_IMPRPART]  T1 ON T0.U_UsePartReport='Y'and T0.NAME = T1.U_Type and T1.U_CardCode='@CardCode' " & vbCrLf & _
        "Where T0.U_Type='ANA' and CASE when isnull(cast(T1.U_RDRReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_RDRReport AS varchar(8000)),'' ) else isnull(cast(T0.U_RDRReport AS varchar(8000)),'' ) end <>'' " & vbCrLf & _
        "union all " & vbCrLf & _
        "SELECT T0.U_UsePartReport 'UsePart',T0.Name as impression,T0.U_Caract,  case when isnull(cast(T1.U_DLNReport AS varchar(8000)),'' )='' then 'STD' else 'SPE' end As Définition, " & vbCrLf & _
        "'DLN' as Rapport,   " & vbCrLf & _
        "CASE when isnull(cast(T1.U_DLNReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_DLNReport AS varchar(8000)),'' ) else isnull(cast(T0.U_DLNReport AS varchar(8000)),'' ) end as 'Modèle RPT' " & vbCrLf & _
        "FROM [@IXVINOR_BBA_IMPRTYPE]  T0  " & vbCrLf & _
        "Left JOIN [@IXVINOR_BBA_IMPRPART]  T1 ON T0.U_UsePartReport='Y'and  T0.NAME = T1.U_Type and T1.U_CardCode='@CardCode' " & vbCrLf & _
        "Where T0.U_Type='ANA' and CASE when isnull(cast(T1.U_DLNReport AS varchar(8000)),'' )<>'' then isnull(cast(T1.U_DLNReport AS varchar(8000)),'' ) else isnull(cast(T0.U_DLNReport AS varchar(8000)),'' ) end  <>''"

    ''' <summary>
    ''' Societe SAP connectée (ou null)
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared SBOcomp As SAPbobsCOM.Company = Nothing

    ''' <summary>
    ''' Application SAP (ou null)
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared SBOapp As SAPbouiCOM.Application = Nothing

    ''' <summary>
    ''' Formulaires SAP
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared SBOforms As SAPbouiCOM.Forms = Nothing

    ''' <summary>
    ''' Fenêtre Splash de suivi d'initialisation de l'application (dans le DllEntry)
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared fSplash As New frmMessageBulle

    Public colSBOForms As New Collection 'Collection des formulaires SAP

    Public Shared AppPath As String 'Chemin d'installation des fichiers de l'application (RPT, BMP, UDO ...)

    Public Sub MenuEvents(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean)
        Try
            If pEvent.BeforeAction Then Exit Sub
            Select Case pEvent.MenuUID
                Case "IXVINOR_BBA_PARAMIMP"
                    frmParamImprType.Load()
            End Select

        Catch ex As Exception
            SBOapp.SetStatusBarMessage(AppName & " : " & ex.Message & " (lors de MenuEvent)", SAPbouiCOM.BoMessageTime.bmt_Medium)
        End Try
    End Sub

    Public Sub ItemEvents(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.FormTypeEx
                Case "140", "139" 'Livraison, Commande
                    frmDocument.Document_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                Case "65053"
                    frmDetailLot.DetailLot_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                Case "IXVINOR_ParamImprType"
                    frmParamImprType.ItemEvent(pFormUID, pEvent, pBubbleEvent)
                Case "IXVINOR_PrOrig" 'Formulaire paramétrage origine
                    ClsOrigine.ItemEvents(pFormUID, pEvent, pBubbleEvent)
                Case "134"
                    FrmPartenaires.FrmPartenaires_ItemEvent(pFormUID, pEvent, pBubbleEvent)
            End Select

        Catch ex As Exception
            SBOapp.SetStatusBarMessage("ImpressionAnalyses : " & ex.Message & " (Lors de ItemEvent sur FormUID:" & pFormUID & ", ItemUID:" & pEvent.ItemUID & ")", SAPbouiCOM.BoMessageTime.bmt_Medium)
        End Try

    End Sub

    Public Sub FormDataEvents(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

    End Sub

    Private Sub InstInfo(ByVal pStr As String)
        If fSplash IsNot Nothing Then
            fSplash.SetInfos(pStr)
        Else
            SBOapp.StatusBar.SetText(pStr, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End If
    End Sub

    ''' <summary>
    ''' Vérification de la structure de la base de données pour le module (table, champs, objets ...)
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub CheckInstall()

        Dim oForm As SAPbouiCOM.Form
        Dim i As Integer = 0
        Dim hasChanged As Boolean = False
        Dim r As Integer
        Dim tmpWaitArray() As String = {"[|  ]", "[/  ]", "[-  ]", "[\  ]", "[ | ]", "[ / ]", "[ - ]", "[ \ ]", "[  |]", "[  /]", "[  -]", "[  \]"}

        Dim ofld As SAPbobsCOM.UserFieldsMD
        Dim tbl As SAPbobsCOM.UserTablesMD

        SBOapp.MetadataAutoRefresh = False

        'Si une table n'existe pas, on la crée
        '*************************************
        If Not SBOTools.UDTExists("IXVINOR_BBA_IMPRTYPE") Then
            tbl = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            tbl.TableName = "IXVINOR_BBA_IMPRTYPE"
            tbl.TableDescription = "BBA : Type d'impression"
            tbl.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            r = tbl.Add

            If r <> 0 Then Throw New Exception("Impossible de créer la table IXVINOR_BBA_IMPRTYPE : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(tbl)
            hasChanged = True

        End If


        '##MG_FIELD_CREATION_START##

        'Caract
        If Not SBOTools.UDFExists("IXVINOR_BBA_IMPRTYPE", "Caract") Then
            ofld = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ofld.TableName = "IXVINOR_BBA_IMPRTYPE"
            ofld.Name = "Caract"
            ofld.Description = "Caractéristiques"
            ofld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ofld.Size = 250
            r = ofld.Add

            If r <> 0 Then Throw New Exception("Impossible de créer le champ 'Caract' pour la table 'IXVINOR_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(ofld)
            hasChanged = True
        End If

        'Type
        If Not SBOTools.UDFExists("IXVINOR_BBA_IMPRTYPE", "Type") Then
            ofld = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ofld.TableName = "IXVINOR_BBA_IMPRTYPE"
            ofld.Name = "Type"
            ofld.Description = "Type de certificat"
            ofld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ofld.Size = 10
            ofld.ValidValues.Value = "ANA"
            ofld.ValidValues.Description = "Certificat d'analyse"
            ofld.ValidValues.Add()
            ofld.ValidValues.Value = "ORI"
            ofld.ValidValues.Description = "Certificat d'origine"
            r = ofld.Add

            If r <> 0 Then Throw New Exception("Impossible de créer le champ 'Type' pour la table 'IXVINOR_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(ofld)
            hasChanged = True
        End If

        'StdReport
        If Not SBOTools.UDFExists("IXVINOR_BBA_IMPRTYPE", "StdReport") Then
            ofld = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ofld.TableName = "IXVINOR_BBA_IMPRTYPE"
            ofld.Name = "StdReport"
            ofld.Description = "Rapport standard"
            ofld.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            ofld.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            r = ofld.Add

            If r <> 0 Then Throw New Exception("Impossible de créer le champ 'StdReport' pour la table 'IXVINOR_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(ofld)
            hasChanged = True
        End If

        'RDRReport
        If Not SBOTools.UDFExists("IXVINOR_BBA_IMPRTYPE", "RDRReport") Then
            ofld = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ofld.TableName = "IXVINOR_BBA_IMPRTYPE"
            ofld.Name = "RDRReport"
            ofld.Description = "Rapport standard (Commande)"
            ofld.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            ofld.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            r = ofld.Add

            If r <> 0 Then Throw New Exception("Impossible de créer le champ 'RDRReport' pour la table 'IXVINOR_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(ofld)
            hasChanged = True
        End If

        'DLNReport
        If Not SBOTools.UDFExists("IXVINOR_BBA_IMPRTYPE", "DLNReport") Then
            ofld = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ofld.TableName = "IXVINOR_BBA_IMPRTYPE"
            ofld.Name = "DLNReport"
            ofld.Description = "Rapport standard (Livraison)"
            ofld.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            ofld.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            r = ofld.Add

            If r <> 0 Then Throw New Exception("Impossible de créer le champ 'DLNReport' pour la table 'IXVINOR_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(ofld)
            hasChanged = True
        End If
        'UsePartReport
        If Not SBOTools.UDFExists("IXVINOR_BBA_IMPRTYPE", "UsePartReport") Then
            ofld = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ofld.TableName = "IXVINOR_BBA_IMPRTYPE"
            ofld.Name = "UsePartReport"
            ofld.Description = "Autorise rapport partenaire"
            ofld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ofld.Size = 1
            r = ofld.Add

            If r <> 0 Then Throw New Exception("Impossible de créer le champ 'Type' pour la table 'IXVINOR_BBA_IMPRTYPE' : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(ofld)
            hasChanged = True
        End If
        '##MG_FIELD_CREATION_END##
        '##MG_FIELD_CREATION_NEXTTABLE##

        If Not SBOTools.UDTExists("IXVINOR_BBA_IMPRPART") Then
            tbl = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            tbl.TableName = "IXVINOR_BBA_IMPRPART"
            tbl.TableDescription = "BBA : Impression partenaire"
            tbl.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            r = tbl.Add

            If r <> 0 Then Throw New Exception("Impossible de créer la table IXVINOR_BBA_IMPRPART : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(tbl)
            hasChanged = True

        End If


        '##MG_FIELD_CREATION_START##

        'Type
        If Not SBOTools.UDFExists("IXVINOR_BBA_IMPRPART", "Type") Then
            ofld = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ofld.TableName = "IXVINOR_BBA_IMPRPART"
            ofld.Name = "Type"
            ofld.Description = "Type d'impression"
            ofld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ofld.Size = 30
            r = ofld.Add

            If r <> 0 Then Throw New Exception("Impossible de créer le champ 'Type' pour la table 'IXVINOR_BBA_IMPRPART' : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(ofld)
            hasChanged = True
        End If

        'CardCode
        If Not SBOTools.UDFExists("IXVINOR_BBA_IMPRPART", "CardCode") Then
            ofld = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ofld.TableName = "IXVINOR_BBA_IMPRPART"
            ofld.Name = "CardCode"
            ofld.Description = "Code partenaire"
            ofld.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ofld.Size = 100
            r = ofld.Add

            If r <> 0 Then Throw New Exception("Impossible de créer le champ 'CardCode' pour la table 'IXVINOR_BBA_IMPRPART' : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(ofld)
            hasChanged = True
        End If


        '##MG_FIELD_CREATION_END##
        '##MG_FIELD_CREATION_NEXTTABLE##


        'StdReport
        If Not SBOTools.UDFExists("IXVINOR_BBA_IMPRPART", "StdReport") Then
            ofld = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ofld.TableName = "IXVINOR_BBA_IMPRPART"
            ofld.Name = "StdReport"
            ofld.Description = "Rapport standard"
            ofld.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            ofld.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            r = ofld.Add

            If r <> 0 Then Throw New Exception("Impossible de créer le champ 'StdReport' pour la table 'IXVINOR_BBA_IMPRPART' : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(ofld)
            hasChanged = True
        End If

        'RDRReport
        If Not SBOTools.UDFExists("IXVINOR_BBA_IMPRPART", "RDRReport") Then
            ofld = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ofld.TableName = "IXVINOR_BBA_IMPRPART"
            ofld.Name = "RDRReport"
            ofld.Description = "Rapport standard (Commande)"
            ofld.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            ofld.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            r = ofld.Add

            If r <> 0 Then Throw New Exception("Impossible de créer le champ 'RDRReport' pour la table 'IXVINOR_BBA_IMPRPART' : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(ofld)
            hasChanged = True
        End If

        'DLNReport
        If Not SBOTools.UDFExists("IXVINOR_BBA_IMPRPART", "DLNReport") Then
            ofld = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ofld.TableName = "IXVINOR_BBA_IMPRPART"
            ofld.Name = "DLNReport"
            ofld.Description = "Rapport standard (Livraison)"
            ofld.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            ofld.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
            r = ofld.Add

            If r <> 0 Then Throw New Exception("Impossible de créer le champ 'DLNReport' pour la table 'IXVINOR_BBA_IMPRPART' : " & SBOcomp.GetLastErrorDescription)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(ofld)
            hasChanged = True
        End If

        '##MG_FIELD_CREATION_END##
        '##MG_FIELD_CREATION_NEXTTABLE##

        If hasChanged Then
            'Si au moins un élément instllé ou modifié, affichage d'une fenêtre "Témoin ...", fenêtre qui ne sera jamais fermée, ce qui empêchera la fermeture de toutes les fenêtres à la demande
            oForm = SBOforms.Add("frmTemoin", SAPbouiCOM.BoFormTypes.ft_Fixed, -1)
            oForm.Top = 8000
            oForm.Left = 8000

            If fSplash IsNot Nothing Then fSplash.SetInfos("Initialisation de " & AppName & "..." & vbCrLf & "Attente de la notification de SBO...")
            SBOapp.StatusBar.SetText("BusinessOne_BA Impressions : ATTENTION : Merci de patienter et de cliquer sur 'Oui' quand SAP vous demandera la fermeture de toutes les fenêtres... " & tmpWaitArray(i), SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
            SBOapp.MetadataAutoRefresh = True
            While SBOTools.FormExists("frmTemoin")
                i = i + 1
                If i > tmpWaitArray.Length - 1 Then i = 0
                SBOapp.StatusBar.SetText("BusinessOne_BA Impressions : ATTENTION : Merci de patienter et de cliquer sur 'Oui' quand SAP vous demandera la fermeture de toutes les fenêtres... " & tmpWaitArray(i), SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                System.Threading.Thread.Sleep(250)
            End While
            If fSplash IsNot Nothing Then
                fSplash.SetInfos("Initialisation de " & AppName & "..." & vbCrLf & "Fin de l'initialisation...")
            End If
            SBOapp.StatusBar.SetText("BusinessOne_BA Impressions : Modifications de la structure de la base de données terminées.", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            frmParamImprType.Load()
        End If

        SBOapp.MetadataAutoRefresh = True

    End Sub

    Public Sub InitMenu()
        Dim needToAdd As Boolean = False

        Dim sXml As String = "<Application>"
        sXml = sXml & "<Menus><action type=""add"">"

        If Not SBOapp.Menus.Exists("IXVINOR_BBA_Definition") Then
            sXml = sXml & "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""43525"" String=""Bulletins d'Analyses"" Type=""2"" UniqueID=""IXVINOR_BBA_Definition""></Menu>"
            needToAdd = True
        End If

        If Not SBOapp.Menus.Exists("IXVINOR_BBA_PARAMIMP") Then
            needToAdd = True
            sXml = sXml & "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""IXVINOR_BBA_Definition"" String=""Paramètres d'impressions"" Type=""1"" UniqueID=""IXVINOR_BBA_PARAMIMP""></Menu>"
        End If




        sXml = sXml & "</action></Menus>"
        sXml = sXml & "</Application>"

        If needToAdd Then SBOapp.LoadBatchActions(sXml)
    End Sub

    Public Shared Function CheckCardCode(ByVal cardCode As String) As Boolean
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        rs.DoQuery("Select [@IXVINOR_PARAMIMP] .* from OCRD inner join [@IXVINOR_PARAMIMP] on code='1' where CardCode='" & Replace(cardCode, "'", "''") & "' and (len(cast(U_IXVINOR_Type1 as varchar))>0 or  isnull(U_Type1,'')='') ")
        If Not rs.EoF Then Return True
        rs.DoQuery("Select [@IXVINOR_PARAMIMP] .* from OCRD inner join [@IXVINOR_PARAMIMP] on code='1' where CardCode='" & Replace(cardCode, "'", "''") & "' and (len(cast(U_IXVINOR_Type2 as varchar))>0 or  isnull(U_Type2,'')='') ")
        If Not rs.EoF Then Return True
        Return False
    End Function

    Private Shared Function GetRPTParams(ByVal pCardCode As String, ByVal pItemCode As String, ByVal pType As String) As Hashtable

        Try
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim rsr As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim sql As String
            Dim aucunCritere As Boolean = True
            Dim caract As String
            Dim Nombre As Integer

            rsr.DoQuery("Select * from (" & VueImpression.Replace("@CardCode", Replace(pCardCode, "'", "''")) & ")V where Type='" & pType & "' ")

            While (Not rsr.EoF)

                'On test si cet item est éligible à ce type d'impression
                'Si oui, on lui lance son type.
                sql = "Select 1 from OITM where ItemCode ='" & IXVINOR_ClassLib.Objets.StrClean(pItemCode, False) & "' "
                caract = rsr.Fields.Item("CARACT").Value.ToString

                If caract <> "*" Then
                    aucunCritere = True
                    For i As Integer = 0 To caract.Split(","c).Length - 1
                        If Integer.TryParse(caract.Split(","c)(i), Nombre) Then
                            If aucunCritere Then
                                sql &= " and ( "
                                aucunCritere = False
                            Else
                                sql &= " or "
                            End If
                            sql &= " QryGroup" & Nombre.ToString() & "='Y' "
                        End If
                    Next
                    If aucunCritere Then
                        sql &= " and 1=2"
                    Else
                        sql &= " )"
                    End If
                End If

                rs.DoQuery(sql)

                If Not rs.EoF Then
                    Dim hsh As New Hashtable
                    hsh.Add("TYPE", rsr.Fields.Item("Impression").Value.ToString)
                    hsh.Add("RPT", rsr.Fields.Item("RPT").Value.ToString)
                    Return hsh
                End If

                rsr.MoveNext()
            End While

            Return Nothing
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return Nothing
        End Try

    End Function

    Public Shared Sub PrintDocCertif(ByVal DocType As Integer, ByVal DocEntry As String, ByVal pCardCode As String, Optional ByVal pItemCode As String = "", Optional ByVal pBatchNum As String = "", Optional ByVal pExportFileName As String = "", Optional ByVal pDontUseThread As Boolean = False)

        Try

            Dim rs As SAPbobsCOM.Recordset
            Dim rse As SAPbobsCOM.Recordset
            Dim rsParam As SAPbobsCOM.Recordset
            Dim err As Boolean = True
            Dim certif As String
            Dim hshPrint As Hashtable
            Dim bNum As String
            Dim iCode As String
            Dim impAna As ImpressionAnalyse
            Dim th As Threading.Thread

            rse = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsParam = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            err = True

            If pItemCode <> "" AndAlso pBatchNum <> "" Then
                rse.DoQuery("SELECT DISTINCT DistNumber AS ""BatchNum"", ItemCode FROM OBTN WHERE ItemCode='" & IXVINOR_ClassLib.Objets.StrClean(pItemCode, False) & "' AND DistNumber='" & IXVINOR_ClassLib.Objets.StrClean(pBatchNum, False) & "'")
            Else
                rse.DoQuery("SELECT BatchNum,ItemCode FROM IBT1_Link WHERE " & IIf(DocType = 17, "Direction=2 ", "Direction<>2 ") & _
                                                                "and BaseType=" & DocType.ToString & _
                                                                " AND BaseEntry=" & CInt(DocEntry).ToString & _
                                                                " AND (('" & IXVINOR_ClassLib.Objets.StrClean(pItemCode, False) & "'='') OR (ItemCode='" & IXVINOR_ClassLib.Objets.StrClean(pItemCode, False) & "')) " & _
                                                                " AND (('" & IXVINOR_ClassLib.Objets.StrClean(pBatchNum, False) & "'='') OR (BatchNum='" & IXVINOR_ClassLib.Objets.StrClean(pBatchNum, False) & "')) " & _
                                                                " group by BatchNum,ItemCode having Sum(Quantity)>0 ")
            End If

            If rse.EoF Then
                SBOapp.SetStatusBarMessage("Le document ne contient pas de lot", SAPbouiCOM.BoMessageTime.bmt_Medium)
                Exit Sub
            End If

            certif = "RDR"
            If DocType = 15 Then certif = "DLN"

            While Not rse.EoF
                bNum = CStr(rse.Fields.Item(0).Value)
                iCode = CStr(rse.Fields.Item(1).Value)

                hshPrint = GetRPTParams(pCardCode, iCode, certif)

                If hshPrint Is Nothing Then
                    'Pas de rapport spécifique : impression du standard

                    PrintStdCertif(bNum, pCardCode, iCode, , pExportFileName, pDontUseThread)
                Else
                    'Rapport spécifique
                    impAna = New ImpressionAnalyse(False)
                    impAna.ItemCode = iCode
                    impAna.BatchNum = bNum
                    impAna.FichierRpt = CStr(hshPrint("RPT"))
                    impAna.DocEntry = CInt(DocEntry)
                    impAna.CardCode = pCardCode
                    impAna.ExportFileName = pExportFileName
                    If pDontUseThread Then
                        impAna.PrintCertificat()
                    Else
                        th = New Threading.Thread(AddressOf impAna.PrintCertificat)
                        th.IsBackground = True
                        th.Start()
                    End If

                End If
                rse.MoveNext()
            End While
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Public Shared Sub PrintStdCertif(ByVal pBatchNum As String, ByVal pCardCode As String, ByVal pItemCode As String, Optional ByVal pIgnoreError As Boolean = False, Optional ByVal pExportFileName As String = "", Optional ByVal pDontUseThread As Boolean = False)

        Dim impAna As ImpressionAnalyse
        Dim th As Threading.Thread
        Dim Type As String = ""

        Try
            Dim rsLot As SAPbobsCOM.Recordset
            Dim rsParam As SAPbobsCOM.Recordset

            rsLot = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsParam = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Dim hshCertif As Hashtable
            hshCertif = GetRPTParams(pCardCode, pItemCode, "STD")

            If hshCertif Is Nothing Then
                If Not pIgnoreError Then SBOapp.MessageBox("Le numéro de lot " & pBatchNum & " n'est pas identifié comme ayant un type d'impression associé.", 1, "Ok")
                Exit Sub
            End If

            'récupération du type d'impression
            Type = CStr(hshCertif("TYPE"))

            impAna = New ImpressionAnalyse(False)
            impAna.ItemCode = pItemCode
            impAna.BatchNum = pBatchNum
            impAna.FichierRpt = CStr(hshCertif("RPT"))
            impAna.CardCode = pCardCode
            impAna.ExportFileName = pExportFileName
            If pDontUseThread Then
                impAna.PrintCertificat()
            Else
                th = New Threading.Thread(AddressOf impAna.PrintCertificat)
                th.IsBackground = True
                th.Start()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub


    '#RPT METHODES

    'Variables globales Rapport
    Private FichierRpt As String = Nothing
    Private BatchNum As String = Nothing
    Private CardCode As String = Nothing
    Private ItemCode As String = Nothing
    Private Init As Boolean = False
    Private DocEntry As Integer = 0
    Private ExportFileName As String = String.Empty

    Public Sub PrintCertificat()
        Dim fNomTbl As String = String.Empty
        Dim fNbLigne As Integer = 0
        Dim CurrentDateTime As Date = Now
        Dim Report As IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport = Nothing

        Try
            Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery("Select * from ""@IXVINOR_BBAPARAMS""")
            If Not rs.EoF Then
                fNbLigne = CInt(rs.Fields.Item("U_NbCarItems").Value)
            End If

            CurrentDateTime = Now

            If Init Then
                FichierRpt = AppPath & "\Init.rpt"
            End If

            Report = CrystalLibTools.loadreport(FichierRpt)

            If SBOcomp.UseTrusted Then
                Report.setTrustedLogon(SBOcomp.Server, SBOcomp.CompanyDB, True)
            Else
                Report.setLogon(SBOcomp.Server, SBOcomp.CompanyDB, SBOTools.SQLLogin, SBOTools.SQLPassword)
            End If

            'Connexion SBO
            If Init Then Exit Sub

            CurrentDateTime = Now

            For Each nomParam As String In Report.Params

                Select Case nomParam.ToUpper
                    Case "BATCHNUM"
                        If BatchNum IsNot Nothing Then Report.ParamValue(nomParam) = BatchNum
                    Case "ITEMCODE"
                        If ItemCode IsNot Nothing Then Report.ParamValue(nomParam) = ItemCode
                    Case "CARDCODE"
                        If CardCode IsNot Nothing Then Report.ParamValue(nomParam) = CardCode
                    Case "NBCARITEM"
                        Report.ParamValue(nomParam) = fNbLigne
                    Case "DOCENTRY"
                        If DocEntry <> 0 Then Report.ParamValue(nomParam) = DocEntry
                End Select

            Next
            If ExportFileName = "" Then
                Report.Preview()
            Else
                Report.ExportToFile(ExportFileName)
            End If

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation, "Edition du certificat")
        Finally
            If Report IsNot Nothing Then Report.Dispose()
        End Try

    End Sub

    Public Sub New(Optional ByVal pInit As Boolean = True)
        Init = pInit
        CrystalLibTools = IXVINOR_CrystalTools.Tools.getCrystalTools(AppName)
        If pInit Then
            Dim th As New Threading.Thread(AddressOf PrintCertificat)
            th.IsBackground = True
            th.Start()
        End If

    End Sub

End Class
