''' <summary>
''' Each test builds a fresh company in a temporary folder through Host.Start, or through Seed for
''' the document tests. It then drives the add-on the way a user would, with menus, opened forms,
''' item clicks and data-table edits. Results are checked in two ways: database state through Rows,
''' and console text through Output. Certificate printing runs in the background, so those checks
''' poll with WaitFor instead of reading Output once. Every class inherits HostTest, so disposing a
''' test gives the console back to the runner.
''' </summary>
Public Class StartTests
    Inherits HostTest
    <Fact>
    Public Sub StartInstallsOnceThenFindsEverything()
        Dim app As SAPbouiCOM.Application = Start()
        ' The three query results are joined by "/": two user tables from OUTB, a count of 11 from
        ' CUFD, and two value/description pairs from UFD1.
        Dim installed As String = "IXVINOR_BBA_IMPRPART;IXVINOR_BBA_IMPRTYPE/11/ANA|Certificat d'analyse;ORI|Certificat d'origine"
        Assert.Equal(installed, Rows("SELECT TableName FROM OUTB") & "/" & Rows("SELECT count(*) FROM CUFD") & "/" & Rows("SELECT FldValue, Descr FROM UFD1"))
        Assert.Equal("U_Caract U_Type U_StdReport U_RDRReport U_DLNReport U_UsePartReport", String.Join(" ", SBOcomp.UserTables.Item("IXVINOR_BBA_IMPRTYPE").UserFields.Fields.Keys.Cast(Of String)))
        Assert.Equal("IXVINOR_ParamImprType", app.Forms.ActiveForm.UniqueID)
        Assert.Equal({"IXVINOR_BBA_Definition", "IXVINOR_BBA_PARAMIMP"}, app.Menus.Keys)

        'Second démarrage sur la même société : rien n'est recréé, aucun formulaire, aucun menu en double
        Dim again As New DllEntry(app)
        ' The same three results after a second DllEntry on the same company show that
        ' installation creates nothing twice.
        Assert.Equal(installed, Rows("SELECT TableName FROM OUTB") & "/" & Rows("SELECT count(*) FROM CUFD") & "/" & Rows("SELECT FldValue, Descr FROM UFD1"))
        ' The one form is the print-type form that the first start left active.
        Assert.Equal(1, app.Forms.Count)
        Assert.Equal(2, app.Menus.Count)
    End Sub
End Class

Public Class ParamImprTypeTests
    Inherits HostTest
    ''' <summary>
    ''' Fills one grid row of the print-type form, with the type fixed to ANA and the report path
    ''' built from the name, then clicks item "1" to save. The path pattern is what the assertion
    ''' below expects.
    ''' </summary>
    Private Shared Sub TypeLine(ByVal f As SAPbouiCOM.Form, ByVal pRow As Integer, ByVal pName As String, ByVal pCaract As String)
        Dim dt As SAPbouiCOM.DataTable = f.Items.Item("GRD").Specific.DataTable
        dt.SetValue("Name", pRow, pName)
        dt.SetValue("Type", pRow, "ANA")
        dt.SetValue("Caract", pRow, pCaract)
        dt.SetValue("StdReport", pRow, "/r/" & pName & ".rpt")
        f.Items.Item("1").Click()
    End Sub

    <Fact>
    Public Sub PrintTypesAreAddedAndEditedFromTheMenu()
        Dim app As SAPbouiCOM.Application = Start()
        ' The form is closed so that the menu has to open it again.
        app.Forms.ActiveForm.Close()
        app.ActivateMenuItem("IXVINOR_BBA_PARAMIMP")
        Dim f As SAPbouiCOM.Form = app.Forms.ActiveForm
        TypeLine(f, 0, "Tous", "*")
        TypeLine(f, 1, "Groupes", "1,3")
        ' A second activation while the form is open must reuse it, so the next assertion expects
        ' only f.
        app.ActivateMenuItem("IXVINOR_BBA_PARAMIMP")
        Assert.Equal({f}, app.Forms)
        ' Editing row 1 and saving must update type code 2 rather than add a third type.
        f.Items.Item("GRD").Specific.DataTable.SetValue("Caract", 1, "2")
        f.Items.Item("1").Click()
        Assert.Equal("1|Tous|ANA|*|/r/Tous.rpt;2|Groupes|ANA|2|/r/Groupes.rpt", Rows("SELECT Code, Name, U_Type, U_Caract, U_StdReport FROM [@IXVINOR_BBA_IMPRTYPE]"))
        Assert.Equal(3, f.Items.Item("GRD").Specific.DataTable.Rows.Count)
    End Sub

    <Fact>
    Public Sub LineWithoutNameIsNotSaved()
        Dim app As SAPbouiCOM.Application = Start()
        ' With an empty name the row is skipped, so the table stays empty and Rows gives "".
        TypeLine(app.Forms.ActiveForm, 0, "", "*")
        Assert.Equal("", Rows("SELECT Code FROM [@IXVINOR_BBA_IMPRTYPE]"))
    End Sub
End Class

Public Class DocumentTests
    Inherits HostTest
    <Fact>
    Public Sub OrderPrintsEachAllocatedBatch()
        ' Order 1 links L1/I1 and L2/I2. I1 has property 3, so it matches "1,3" and uses rdr13. I2
        ' falls to "*", which has no order report, so it uses std and prints an empty DocEntry.
        Seed().OpenForm("139", "1").Items.Item("IXV_CERT").Click()
        Assert.True(WaitFor(Printed("rdr13", "L1", "I1", "C001", "1")), Output) 'Propriété 3 dans la liste 1,3 ; Caract non numérique sauté
        Assert.True(WaitFor(Printed("std", "L2", "I2", "C001", "")), Output) 'Aucun rapport de commande : certificat standard, type *
    End Sub

    <Fact>
    Public Sub DeliveryPrintsWithDeliveryReports()
        ' "Groupes" has no delivery report, so the expected report is dln from type "*".
        Seed().OpenForm("140", "1").Items.Item("IXV_CERT").Click()
        Assert.True(WaitFor(Printed("dln", "L1", "I1", "C001", "1")), Output)
    End Sub

    <Fact>
    Public Sub OrderWithoutBatchSaysSo()
        ' No IBT1_Link row has type 17 and entry 3.
        Seed().OpenForm("139", "3").Items.Item("IXV_CERT").Click()
        Assert.Contains("[Barre d'état] Le document ne contient pas de lot", Output)
    End Sub

    <Fact>
    Public Sub OneBatchIsExportedToAFile()
        Seed()
        ' The file must hold exactly the filled text, with C002 and entry 2.
        PrintDocCertif(17, "2", "C002", "I1", "L1", Dir & "/out.txt", True)
        Assert.Equal(Printed("rdr13", "L1", "I1", "C002", "2"), IO.File.ReadAllText(Dir & "/out.txt"))
    End Sub
End Class

Public Class DetailLotTests
    Inherits HostTest
    <Fact>
    Public Sub BatchPrintsItsStandardCertificate()
        ' A batch has no document, so CardCode and DocEntry come out empty.
        Seed().OpenForm("65053", "1").Items.Item("IXV_CERT").Click()
        Assert.True(WaitFor(Printed("std13", "L1", "I1", "", "")), Output)
    End Sub

    <Fact>
    Public Sub BatchWithoutPrintTypeIsNotPrinted()
        Dim app As SAPbouiCOM.Application = Seed()
        ' Without type "*", I2 matches no type, so no preview appears.
        Rows("DELETE FROM [@IXVINOR_BBA_IMPRTYPE] WHERE U_Caract='*'")
        app.OpenForm("65053", "2").Items.Item("IXV_CERT").Click()
        Assert.Contains("[Message] Le numéro de lot L2 n'est pas identifié comme ayant un type d'impression associé.", Output)
        Assert.DoesNotContain("Aperçu", Output)
    End Sub
End Class

Public Class PartenairesTests
    Inherits HostTest
    <Fact>
    Public Sub PartnerReportIsStoredShownAndUsed()
        Dim app As SAPbouiCOM.Application = Seed()
        Dim f As SAPbouiCOM.Form = app.OpenForm("134", "C001")
        f.Items.Item("IXV_IMPR").Click()
        ' The stored line shows that row 0 is type "Groupes".
        f.Items.Item("IXV_GRD").Specific.DataTable.SetValue("RDRReport", 0, Dir & "/part.rpt")
        f.Items.Item("1").Click()
        Assert.Equal("Groupes|C001||" & Dir & "/part.rpt|", Rows("SELECT U_Type, U_CardCode, U_StdReport, U_RDRReport, U_DLNReport FROM [@IXVINOR_BBA_IMPRPART]"))

        f = app.OpenForm("134", "C001")
        f.Items.Item("IXV_IMPR").Click()
        Assert.Equal(Dir & "/part.rpt", f.Items.Item("IXV_GRD").Specific.DataTable.GetValue("RDRReport", 0))
        ' Only C001 has a partner line, so order 2 keeps rdr13.
        app.OpenForm("139", "1").Items.Item("IXV_CERT").Click()
        app.OpenForm("139", "2").Items.Item("IXV_CERT").Click()
        Assert.True(WaitFor(Printed("part", "L1", "I1", "C001", "1")), Output)
        Assert.True(WaitFor(Printed("rdr13", "L1", "I1", "C002", "2")), Output)
    End Sub

    <Fact>
    Public Sub CheckCardCodeReadsPartnerTypes()
        Seed()
        ' In the seeded OCRD rows, C001 has 'A' in the third column and C002 has NULL.
        Assert.True(CheckCardCode("C001"))
        Assert.False(CheckCardCode("C002"))
    End Sub
End Class
