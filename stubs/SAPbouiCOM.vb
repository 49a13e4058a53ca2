' Stand-in de l'API UI de SAP Business One (SAPbouiCOM) : l'écran est la console.
Namespace SAPbouiCOM
    Public Enum BoMessageTime
        bmt_Short
        bmt_Medium
    End Enum
    Public Enum BoStatusBarMessageType
        smt_Warning
        smt_Error
        smt_Success
    End Enum
    Public Enum BoFormTypes
        ft_Fixed
        ft_Sizable
    End Enum
    Public Enum BoEventTypes
        et_ITEM_PRESSED = 1
        et_FORM_LOAD = 16
    End Enum
    Public Enum BoFormItemTypes
        it_BUTTON = 4
        it_GRID = 128
    End Enum

    Public Class MenuEvent
        Public MenuUID As String
        Public BeforeAction As Boolean
    End Class

    Public Class ItemEvent
        Public FormTypeEx, ItemUID As String
        Public EventType As BoEventTypes
        Public BeforeAction As Boolean
    End Class

    Public Class BusinessObjectInfo
    End Class

    Public Class Company
        Public Function GetDICompany() As Object
            Return Application.DI
        End Function
    End Class

    Public Class StatusBar
        ''' <summary>
        ''' Prints to the console and ignores Seconds and Type.
        ''' </summary>
        Public Sub SetText(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Short, Optional ByVal Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
            Console.WriteLine("[Barre d'état] " & Text)
        End Sub
    End Class

    Public Class Menus
        Inherits Dictionary(Of String, String)
        Public Function Exists(ByVal UniqueID As String) As Boolean
            Return ContainsKey(UniqueID)
        End Function
    End Class

    Public Class Application
        Friend Shared DI As SAPbobsCOM.Company
        Public Event MenuEvent(ByRef pVal As MenuEvent, ByRef BubbleEvent As Boolean)
        Public Event ItemEvent(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Public Forms As New Forms With {.App = Me}
        Public Menus As New Menus
        Public StatusBar As New StatusBar
        Public Company As New Company

        Public Sub New(ByVal pCompany As SAPbobsCOM.Company)
            DI = pCompany
        End Sub

        ''' <summary>Après une modification des tables ou champs utilisateur, SAP ferme toutes les fenêtres</summary>
        Public WriteOnly Property MetadataAutoRefresh As Boolean
            Set(ByVal value As Boolean)
                If Not value OrElse Not DI.Changed Then Exit Property
                DI.Changed = False
                For Each f As Form In Forms.ToArray
                    f.Close()
                Next
            End Set
        End Property

        ''' <summary>
        ''' Seconds is ignored and there is no IsError argument, so SetText's default makes every
        ''' message an error.
        ''' </summary>
        Public Sub SetStatusBarMessage(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Medium)
            StatusBar.SetText(Text)
        End Sub

        ''' <summary>
        ''' Returns DefaultBtn at once, whereas SAP waits for the user to press a button and returns
        ''' that button.
        ''' </summary>
        Public Function MessageBox(ByVal Text As String, Optional ByVal DefaultBtn As Integer = 1, Optional ByVal Btn1Caption As String = "Ok") As Integer
            Console.WriteLine("[Message] " & Text)
            Return DefaultBtn
        End Function

        ''' <summary>
        ''' Only Menu elements are read, added as menus and printed, and the result is always empty,
        ''' unlike SAP, which runs every batch action in the XML.
        ''' </summary>
        Public Function LoadBatchActions(ByRef XmlStr As String) As String
            For Each m As XElement In XElement.Parse(XmlStr).Descendants("Menu")
                Menus.Add(m.@UniqueID, m.@String)
                Console.WriteLine("Menu ajouté : " & m.@String & " (" & m.@UniqueID & ")")
            Next
            Return ""
        End Function

        Public Sub ActivateMenuItem(ByVal MenuUID As String)
            If Not Menus.Exists(MenuUID) Then Throw New Exception("menu inconnu : " & MenuUID)
            For Each before As Boolean In {True, False}
                Dim bubble As Boolean = True
                RaiseEvent MenuEvent(New MenuEvent With {.MenuUID = MenuUID, .BeforeAction = before}, bubble)
                If Not bubble Then Exit Sub
            Next
        End Sub

        Friend Sub RaiseItemEvent(ByVal pForm As Form, ByVal pType As BoEventTypes, ByVal pItemUID As String)
            For Each before As Boolean In {True, False}
                Dim bubble As Boolean = True
                RaiseEvent ItemEvent(pForm.UniqueID, New ItemEvent With {.FormTypeEx = pForm.TypeEx, .ItemUID = pItemUID, .EventType = pType, .BeforeAction = before}, bubble)
                If Not bubble Then Exit Sub
            Next
        End Sub

        ''' <summary>Ouvre un formulaire système sur un enregistrement : 139 commande, 140 livraison, 134 partenaire, 65053 détail de lot</summary>
        Public Function OpenForm(ByVal FormType As String, ByVal Key As String) As Form
            Dim src() As String = Split("139 ORDR DocEntry 140 ODLN DocEntry 134 OCRD CardCode 65053 OBTN AbsEntry")
            Dim i As Integer = Array.IndexOf(src, FormType)
            If i < 0 Then Throw New Exception("formulaire inconnu : " & FormType)
            Dim ds As Data.DataTable = DI.Query("SELECT * FROM " & src(i + 1) & " WHERE " & src(i + 2) & "=@p0", Key)
            If ds.Rows.Count = 0 Then Throw New Exception("enregistrement introuvable : " & Key)
            Dim f As Form = Forms.Add(FormType)
            f.DataSources.DBDataSources.Add(src(i + 1)).Merge(ds)
            For Each uid As String In {"1", "2"}
                Dim it As Item = f.Items.Add(uid, BoFormItemTypes.it_BUTTON)
                it.Left = 5 + 70 * (CInt(uid) - 1)
                it.Top = 400
                it.Specific.Caption = If(uid = "1", "OK", "Annuler")
            Next
            RaiseItemEvent(f, BoEventTypes.et_FORM_LOAD, "")
            Return f
        End Function
    End Class

    Public Class Forms
        Inherits List(Of Form)
        Friend App As Application

        ''' <summary>
        ''' BorderStyle and Count are ignored.
        ''' </summary>
        Public Overloads Function Add(ByVal FormType As String, Optional ByVal BorderStyle As BoFormTypes = BoFormTypes.ft_Sizable, Optional ByVal Count As Integer = -1) As Form
            Static n As Integer
            n += 1
            Dim f As New Form With {.App = App, .TypeEx = FormType, .UniqueID = FormType}
            If Item(FormType) IsNot Nothing Then f.UniqueID = FormType & "_" & n
            MyBase.Add(f)
            Console.WriteLine("Formulaire ouvert : " & f.UniqueID)
            Return f
        End Function

        Default Public Overloads ReadOnly Property Item(ByVal UniqueID As String) As Form
            Get
                ' An unknown UniqueID gives Nothing here, whereas SAP's Forms.Item raises an
                ' error.
                Return Find(Function(f) f.UniqueID = UniqueID)
            End Get
        End Property

        Public ReadOnly Property ActiveForm As Form
            Get
                If Count = 0 Then Throw New Exception("aucun formulaire ouvert")
                Return Me(Count - 1)
            End Get
        End Property
    End Class

    Public Class Form
        Friend App As Application
        Public UniqueID, TypeEx, Title As String
        Public Top, Left As Integer
        Public Items As New Items With {.Form = Me}
        Public DataSources As New DataSources

        Public Sub Close()
            App.Forms.Remove(Me)
            Console.WriteLine("Formulaire fermé : " & UniqueID)
        End Sub

        Public Sub [Select]()
            App.Forms.Remove(Me)
            App.Forms.Add(Me)
            Console.WriteLine("Formulaire au premier plan : " & UniqueID)
        End Sub
    End Class

    Public Class Items
        Inherits List(Of Item)
        Friend Form As Form

        Public Overloads Function Add(ByVal UniqueID As String, ByVal Type As BoFormItemTypes) As Item
            Dim it As New Item With {.Form = Form, .UniqueID = UniqueID, .Specific = If(Type = BoFormItemTypes.it_GRID, CObj(New Grid), New Button)}
            MyBase.Add(it)
            Return it
        End Function

        Default Public Overloads ReadOnly Property Item(ByVal UniqueID As String) As Item
            Get
                Item = Find(Function(i) i.UniqueID = UniqueID)
                If Item Is Nothing Then Throw New Exception("élément inconnu : " & UniqueID)
            End Get
        End Property
    End Class

    Public Class Item
        Friend Form As Form
        Public UniqueID As String
        Public Top, Left As Integer
        Public Width As Integer = 65
        Public Specific As Object

        Public Sub Click()
            Form.App.RaiseItemEvent(Form, BoEventTypes.et_ITEM_PRESSED, UniqueID)
        End Sub
    End Class

    Public Class Button
        Public Caption As String
    End Class

    Public Class Grid
        Public DataTable As DataTable
    End Class

    Public Class DataSources
        Public DBDataSources As New DataTables(Of DBDataSource)
        Public DataTables As New DataTables(Of DataTable)
    End Class

    Public Class DataTables(Of T As {DataTable, New})
        Inherits Dictionary(Of String, T)
        Public Overloads Function Add(ByVal UniqueID As String) As T
            Add(UniqueID, New T)
            Return Item(UniqueID)
        End Function
    End Class

    ''' <summary>Table de données d'un formulaire (grille) ou source de données d'un formulaire système ; une valeur NULL se lit vide</summary>
    Public Class DataTable
        Inherits Data.DataTable

        Public Sub ExecuteQuery(ByVal QueryStr As String)
            Reset()
            Merge(Application.DI.Query(QueryStr))
        End Sub

        Public Function GetValue(ByVal Column As Object, ByVal rowIndex As Integer) As Object
            GetValue = Rows(rowIndex)(Column)
            If IsDBNull(GetValue) Then GetValue = ""
        End Function

        Public Sub SetValue(ByVal Column As Object, ByVal rowIndex As Integer, ByVal Value As Object)
            Rows(rowIndex)(Column) = Value
        End Sub
    End Class

    Public Class DBDataSource
        Inherits DataTable
    End Class
End Namespace
