Imports ObsaTix
Imports ObsaTix.ExecutionProperties

''' <summary>
''' Drives frmPlanifParams and frmADOSQLResult through controls found by name, reading the outcome
''' from Prop.ToString and DialogResult.
''' </summary>
Public Class FormulairesTests

    Private Shared Function Dialogue(pProp As ExecutionProperties, pSaisie As Action(Of frmPlanifParams)) As frmPlanifParams
        ' Prop is set before Show, and AfficheUnePlanification relies on the controls reflecting
        ' it once Show returns; the form stays modeless so the test can fill it afterwards.
        Dim f As New frmPlanifParams With {.Prop = pProp}
        f.Show()
        pSaisie(f)
        Return f
    End Function

    ''' <summary>
    ''' Clique sur Valider ; rend le titre de la boîte de message qui refuse la saisie, ou "".
    ''' </summary>
    Private Shared Function Valider(pForm As frmPlanifParams) As String
        ' The click runs synchronously, so a modal refusal box would block; FermerMessages closes
        ' it from its timer and returns "" when the input is accepted.
        Return FermerMessages(Sub() Controle(Of Button)(pForm, "bValider").PerformClick())
    End Function

    Private Shared Sub PlanifieA(pForm As frmPlanifParams, pPlanification As String, ParamArray pHeures As String())
        ' Switches to planned mode, picks the schedule by its combo text, and adds one grid row
        ' per time in the first column; "" adds a blank row.
        Controle(Of RadioButton)(pForm, "crExecPlanif").Checked = True
        Controle(Of ComboBox)(pForm, "cPlanifName").Text = pPlanification
        For Each Heure In pHeures
            Controle(Of DataGridView)(pForm, "lHoraires").Rows.Add(Heure)
        Next
    End Sub

    <Fact>
    Public Sub AfficheUnePlanification()
        Dim f = Dialogue(New ExecutionProperties With {.ExecutionType = Exec_Type.Planifié, .ExecPlanifType = Planif_Type.Chaque_mois, .ExecPlanifDay = "1|15", .PlanifTime = "08:00|20:00"}, Sub(d) Return)
        Assert.True(Controle(Of RadioButton)(f, "crExecPlanif").Checked)
        ' ExecPlanifDay "1|15" is shown as "1,15", and each time in "08:00|20:00" gets its own
        ' row, so row 1 holds 20:00.
        Assert.Equal("1,15", Controle(Of TextBox)(f, "tPlanifDays").Text)
        Assert.Equal("20:00", Controle(Of DataGridView)(f, "lHoraires")("DebH", 1).Value)
        f.Close()
        ' With no ExecutionType, a frequency plus a day and a time range gives regular mode with
        ' the restriction box ticked, and "08:00-12:00" splits into DebH and FinH of row 0.
        f = Dialogue(New ExecutionProperties With {.FreqScan = 5, .ExecPlanifDay = "Mardi", .PlanifTime = "08:00-12:00"}, Sub(d) Return)
        Assert.True(Controle(Of CheckBox)(f, "chDefineRegulAv").Checked)
        Assert.Equal("Mardi", Controle(Of CheckedListBox)(f, "lWeekDays").CheckedItems(0))
        Assert.Equal("12:00", Controle(Of DataGridView)(f, "lHoraires")("FinH", 0).Value)
        f.Close()
    End Sub

    <Fact>
    Public Sub ValiderEcritLaPlanificationDansChaqueMode()
        ' Each key is the expected Prop.ToString text; each value fills the form.
        Dim Attendus As New Dictionary(Of String, Action(Of frmPlanifParams)) From {
            {"Toutes les 5 minutes les Lundi,Jeudi de 08:00 à 12:00", Sub(f)
                                                                           Controle(Of MaskedTextBox)(f, "tFreqScan").Text = "5"
                                                                           Controle(Of ComboBox)(f, "cInterval").Text = "minutes"
                                                                           Controle(Of CheckBox)(f, "chDefineRegulAv").Checked = True
                                                                           ' Checking item 3 and then item 0 yields
                                                                           ' "Lundi,Jeudi", so the text follows list order, not
                                                                           ' check order.
                                                                           Controle(Of CheckedListBox)(f, "lWeekDays").SetItemChecked(3, True)
                                                                           Controle(Of CheckedListBox)(f, "lWeekDays").SetItemChecked(0, True)
                                                                           ' Une première ligne vide ne laisse pas de plage vide.
                                                                           Controle(Of DataGridView)(f, "lHoraires").Rows.Add()
                                                                           Controle(Of DataGridView)(f, "lHoraires").Rows.Add("08:00", "12:00")
                                                                       End Sub},
            {"Chaque jour à 08:00,20:00", Sub(f) PlanifieA(f, "chaque jour", "08:00", "20:00")},
            {"Chaque mois le(s) 1,15,31 à 08:00", Sub(f)
                                                       PlanifieA(f, "chaque mois", "08:00")
                                                       ' "1, 15,,31" becomes "1,15,31": spaces and empty
                                                       ' entries are dropped, and 31 is accepted while 32
                                                       ' is refused below.
                                                       Controle(Of TextBox)(f, "tPlanifDays").Text = "1, 15,,31"
                                                   End Sub},
            {"Chaque semaine le(s) Mardi à 08:00", Sub(f)
                                                        ' A leading blank time row is skipped, so the text
                                                        ' reads "à 08:00".
                                                        PlanifieA(f, "chaque semaine", "", "08:00")
                                                        Controle(Of CheckedListBox)(f, "lWeekDays").SetItemChecked(1, True)
                                                    End Sub},
            {"Une fois le 05/03/2021 à 08:00", Sub(f)
                                                    PlanifieA(f, "une fois", "08:00")
                                                    ' VB date literals are month-first, so #3/5/2021# is
                                                    ' 5 March and shows as 05/03/2021.
                                                    Controle(Of DateTimePicker)(f, "cPlanifUneFois_Date").Value = #3/5/2021#
                                                End Sub}}
        For Each Attendu In Attendus
            Dim f = Dialogue(New ExecutionProperties, Attendu.Value)
            Assert.Equal("", Valider(f))
            ' Accepting sets DialogResult to OK even though the form was shown without ShowDialog.
            Assert.Equal(DialogResult.OK, f.DialogResult)
            Assert.Equal(Attendu.Key, f.Prop.ToString)
        Next
    End Sub

    <Fact>
    Public Sub SaisiesRefusees()
        ' In order: empty frequency, "8:30" without its leading zero, daily with no time,
        ' non-numeric day, day 32, and weekly with no day checked.
        Dim Refus As New List(Of Action(Of frmPlanifParams)) From {
            Sub(f) Controle(Of MaskedTextBox)(f, "tFreqScan").Text = "",
            Sub(f)
                Controle(Of CheckBox)(f, "chDefineRegulAv").Checked = True
                Controle(Of DataGridView)(f, "lHoraires").Rows.Add("8:30", "12:00")
            End Sub,
            Sub(f) PlanifieA(f, "chaque jour"),
            Sub(f)
                PlanifieA(f, "chaque mois", "08:00")
                Controle(Of TextBox)(f, "tPlanifDays").Text = "1a"
            End Sub,
            Sub(f)
                PlanifieA(f, "chaque mois", "08:00")
                Controle(Of TextBox)(f, "tPlanifDays").Text = "32"
            End Sub,
            Sub(f) PlanifieA(f, "chaque semaine", "08:00")}
        For Each Saisie In Refus
            Dim f = Dialogue(New ExecutionProperties, Saisie)
            Assert.NotEqual("", Valider(f))
            ' A refused input leaves Prop at its defaults, whose text is "Toutes les 12 heures",
            ' and closing afterwards gives Abort.
            Assert.Equal("Toutes les 12 heures", f.Prop.ToString)
            f.Close()
            Assert.Equal(DialogResult.Abort, f.DialogResult)
        Next
    End Sub

    <Fact>
    Public Sub AnnulerFinitParAbort()
        Dim f = Dialogue(New ExecutionProperties, Sub(d) Controle(Of MaskedTextBox)(d, "tFreqScan").Text = "5")
        Controle(Of Button)(f, "bAnnuler").PerformClick()
        Assert.Equal(DialogResult.Abort, f.DialogResult)
        ' Cancel discards the typed 5, so FreqScan keeps its default of 12.
        Assert.Equal(12, f.Prop.FreqScan)
    End Sub

    <Fact>
    Public Sub FenetreDeResultatAfficheLesLignesEtGardeSaTailleEtSaPosition()
        Using Pg = OuvrirPostgreSQL()
            ' The table is written through ODBC and that connection closed before the ADODB
            ' connection reads it.
            Executer(Pg, "DROP TABLE IF EXISTS fenetre_t", "CREATE TABLE fenetre_t (nom varchar(10), n int4)", "INSERT INTO fenetre_t VALUES ('a', 1), ('b', 2)")
        End Using
        Dim Cnx As New ADODB.Connection
        Cnx.Open(CnxPostgreSQL)
        Dim f As New frmADOSQLResult(Cnx, "SELECT nom, n FROM fenetre_t ORDER BY n")
        f.Show()
        Assert.Equal(16, f.Icon.Width)
        Dim Grille = Controle(Of DataGridView)(f, "dgvSQLResult")
        Assert.Equal(2, Grille.Rows.Count)
        Assert.Equal("b", Grille("nom", 1).Value)
        ' Column width, location and size are changed so that closing has something to save.
        Grille.Columns("nom").Width = 123
        f.Location = New Drawing.Point(40, 50)
        f.Size = New Drawing.Size(500, 300)
        Controle(Of Button)(f, "bFermer").PerformClick()
        Assert.True(f.IsDisposed)
        ' The width is stored under the form name, a dot and the grid name, with one key per
        ' column, as DGVSaveColsSize writes it.
        Assert.Equal("123", GetSetting("ObsaTix", "frmADOSQLResult.dgvSQLResult", "nom"))
        f = New frmADOSQLResult(Cnx, "SELECT 1")
        f.Show()
        ' A new window, even on another query, reopens at the saved location and size because the
        ' restore switches StartPosition to Manual.
        Assert.Equal(New Drawing.Point(40, 50), f.Location)
        Assert.Equal(New Drawing.Size(500, 300), f.Size)
        f.Close()
        Cnx.Close()
    End Sub

End Class
