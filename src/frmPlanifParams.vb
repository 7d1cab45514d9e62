''' <summary>
''' A dialog that edits an ExecutionProperties object, choosing either regular execution (a
''' frequency and unit, optionally limited to checked weekdays and start–end time ranges) or planned
''' execution (daily, weekly, monthly or once, at listed times). Load copies Prop into the controls,
''' and ActivateItems shows or hides controls after every mode change. bValider checks the inputs
''' for the chosen mode and writes them back into Prop as pipe-separated strings. ValideReturn
''' records whether that check finished, and FormClosing turns it into DialogResult OK or Abort, so
''' a caller sets Prop before showing the form and reads it after an OK result.
''' </summary>
Public Class frmPlanifParams

    ''' <summary>
    ''' Supplied by the caller, or created empty in Load when left Nothing. The same object is
    ''' modified in place, and only after the checks for the chosen mode pass.
    ''' </summary>
    Public Prop As ExecutionProperties = Nothing
    ''' <summary>
    ''' Set to True only at the end of a successful bValider_Click. Read in FormClosing to choose
    ''' the dialog result.
    ''' </summary>
    Private ValideReturn As Boolean = False

    ''' <summary>
    ''' Derives every control's visibility from crExecRegul, chDefineRegulAv and the text of
    ''' cPlanifName. In regular mode the grid has a start column and an end column. In planned mode
    ''' only DebH is shown, relabelled "Horaires".
    ''' </summary>
    Private Sub ActivateItems()
        If Me.crExecRegul.Checked Then
            Me.lPlanif.Visible = False
            Me.cPlanifName.Visible = False
            Me.cPlanifUneFois_Date.Visible = False
            Me.tPlanifDays.Visible = False
            Me.ldescDays.Visible = False

            Me.tFreqScan.Visible = True
            Me.cInterval.Visible = True
            Me.chDefineRegulAv.Visible = True
            ' The weekday list and time grid belong to the advanced regular settings and appear
            ' only while that box is checked.
            If Me.chDefineRegulAv.Checked Then
                Me.lDays.Visible = True
                Me.lWeekDays.Visible = True
                Me.lHeures.Visible = True
                Me.lHoraires.Visible = True

            Else
                Me.lDays.Visible = False
                Me.lWeekDays.Visible = False
                Me.lHeures.Visible = False
                Me.lHoraires.Visible = False
            End If
            Me.DebH.HeaderText = "Début"
            Me.FinH.HeaderText = "Fin"
            Me.FinH.Visible = True

        Else
            Me.lPlanif.Visible = True
            Me.cPlanifName.Visible = True
            ' These tests compare the exact display text of cPlanifName. Renaming a combo item
            ' would silently change which controls appear.
            Me.cPlanifUneFois_Date.Visible = Me.cPlanifName.Text = "une fois"
            Me.tPlanifDays.Visible = Me.cPlanifName.Text = "chaque mois"
            Me.ldescDays.Visible = tPlanifDays.Visible

            Me.tFreqScan.Visible = False
            Me.cInterval.Visible = False
            Me.chDefineRegulAv.Visible = False

            ' lDays is hidden only for daily plans, while the weekday list is shown only for
            ' weekly ones.
            Me.lDays.Visible = Me.cPlanifName.Text <> "chaque jour"
            Me.lWeekDays.Visible = Me.cPlanifName.Text = "chaque semaine"
            Me.lHeures.Visible = True
            Me.lHoraires.Visible = True

            Me.FinH.Visible = False
            Me.DebH.HeaderText = "Horaires"

            ' The grid is drawn taller for daily plans, where lDays is hidden.
            If Me.cPlanifName.Text = "chaque jour" Then
                Me.lHoraires.Height = 154
            Else
                Me.lHoraires.Height = 90
            End If

        End If
    End Sub

    ''' <summary>
    ''' Every change handler just re-runs ActivateItems, so the layout always follows the latest
    ''' state of the mode controls.
    ''' </summary>
    Private Sub chDefineRegulAv_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chDefineRegulAv.CheckedChanged
        ActivateItems()
    End Sub

    Private Sub crExecRegul_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crExecRegul.CheckedChanged
        ActivateItems()
    End Sub

    Private Sub crExecPlanif_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crExecPlanif.CheckedChanged
        ActivateItems()
    End Sub

    Private Sub cPlanifName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cPlanifName.SelectedIndexChanged
        ActivateItems()
    End Sub

    ''' <summary>
    ''' Runs for every close, including Annuler and the window's close box. Only a close made after
    ''' a successful validation yields OK.
    ''' </summary>
    Private Sub frmPlanifParams_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.ValideReturn Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            Me.DialogResult = Windows.Forms.DialogResult.Abort
        End If
    End Sub

    ''' <summary>
    ''' Resets the validation flag and fills the controls from Prop. Setting the checkboxes and
    ''' cPlanifName text fires the change handlers, which refresh the layout.
    ''' </summary>
    Private Sub frmPlanifParams_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.ValideReturn = False
        If Me.Prop Is Nothing Then
            Me.Prop = New ExecutionProperties
        End If

        If Me.Prop.LastExecution = Nothing Then
            Me.tLastExec.Text = "Pas encore exécuté"
        Else
            Me.tLastExec.Text = Format(Me.Prop.LastExecution, "Le dd/MM/yyyy à HH:mm")
        End If

        ' Any ExecutionType other than Regulier is loaded as a planned execution.
        If Me.Prop.ExecutionType = ExecutionProperties.Exec_Type.Regulier Then
            'Planification régulière
            Me.crExecRegul.Checked = True
            Select Case Me.Prop.ExecIntervalType
                Case ExecutionProperties.Interval_Type.heures
                    Me.cInterval.Text = "heures"
                Case ExecutionProperties.Interval_Type.minutes
                    Me.cInterval.Text = "minutes"
                Case ExecutionProperties.Interval_Type.secondes
                    Me.cInterval.Text = "secondes"
            End Select
            Me.tFreqScan.Text = Me.Prop.FreqScan.ToString

            ' The advanced box is ticked when either weekdays or time ranges are stored.
            If (Me.Prop.ExecPlanifDay <> "") OrElse (Me.Prop.PlanifTime <> "") Then
                Me.chDefineRegulAv.Checked = True
                'affichage des jours dans les checkbox
                If Me.Prop.ExecPlanifDay <> "" Then
                    ' Each pipe-separated name is located in lWeekDays by IndexOf and checked, so
                    ' stored names must match the list items exactly.
                    For i As Integer = 0 To Me.Prop.ExecPlanifDay.ToString.Split("|").Length - 1
                        Me.lWeekDays.SetItemChecked(Me.lWeekDays.Items.IndexOf(Me.Prop.ExecPlanifDay.ToString.Split("|")(i)), True)
                    Next
                End If
                If Me.Prop.PlanifTime.ToString <> "" Then
                    ' In regular mode each entry is "start-end". For example,
                    ' "08:00-12:00|14:00-18:00" adds two rows: 08:00/12:00 and 14:00/18:00.
                    Dim nbOfTime As Integer = Me.Prop.PlanifTime.Split("|").Length
                    For i As Integer = 0 To nbOfTime - 1
                        Dim s As String = Me.Prop.PlanifTime.Split("|")(i)
                        Me.lHoraires.Rows.Add()
                        Me.lHoraires("DebH", i).Value = s.Split("-")(0)
                        Me.lHoraires("FinH", i).Value = s.Split("-")(1)
                    Next
                End If
            Else
                Me.chDefineRegulAv.Checked = False
            End If


        Else
            'Planification définie
            Me.crExecPlanif.Checked = True
            Select Case Me.Prop.ExecPlanifType
                Case ExecutionProperties.Planif_Type.Chaque_jour
                    Me.cPlanifName.Text = "chaque jour"
                Case ExecutionProperties.Planif_Type.Chaque_mois
                    Me.cPlanifName.Text = "chaque mois"
                    ' Stored monthly days such as "1|15" are shown to the user as "1,15".
                    Me.tPlanifDays.Text = Me.Prop.ExecPlanifDay.ToString.Replace("|", ",")
                Case ExecutionProperties.Planif_Type.Chaque_semaine
                    Me.cPlanifName.Text = "chaque semaine"
                    If Me.Prop.ExecPlanifDay <> "" Then
                        For i As Integer = 0 To Me.Prop.ExecPlanifDay.ToString.Split("|").Length - 1
                            Me.lWeekDays.SetItemChecked(Me.lWeekDays.Items.IndexOf(Me.Prop.ExecPlanifDay.ToString.Split("|")(i)), True)
                        Next
                    End If
                Case ExecutionProperties.Planif_Type.Une_fois
                    Me.cPlanifName.Text = "une fois"
                    ' For a single run, ExecPlanifDay holds the date itself and is assigned
                    ' directly to the picker.
                    Me.cPlanifUneFois_Date.Value = Me.Prop.ExecPlanifDay
            End Select
            'Horaires
            If Me.Prop.PlanifTime <> "" Then
                ' In planned mode each pipe-separated entry is a single "HH:mm" time, placed in
                ' DebH.
                Dim nbOfTime As Integer = Me.Prop.PlanifTime.Split("|").Length
                For i As Integer = 0 To nbOfTime - 1
                    Dim s As String = Me.Prop.PlanifTime.Split("|")(i)
                    Me.lHoraires.Rows.Add()
                    Me.lHoraires("DebH", i).Value = s
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closing without validating leaves ValideReturn False, so FormClosing reports Abort.
    ''' </summary>
    Private Sub bAnnuler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAnnuler.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Any failed check shows a message and exits, leaving the form open and Prop untouched.
    ''' </summary>
    Private Sub bValider_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bValider.Click
        ' Checked weekday names joined by "|" in list order. For example, checking the first and
        ' third items gives "first|third". It is used in weekly mode and in advanced regular mode.
        Dim SDays As Object = ""
        For i As Integer = 0 To Me.lWeekDays.CheckedItems.Count - 1
            If i > 0 Then
                SDays += "|"
            End If
            SDays += Me.lWeekDays.CheckedItems(i).ToString
        Next
        If Me.crExecRegul.Checked Then
            ' The frequency is only checked for emptiness before CInt converts it further down.
            If Me.tFreqScan.Text = "" Then
                MsgBox("Fréquence non valide")
                Exit Sub
            End If
            Dim SPlanifTime As String = ""
            If Me.chDefineRegulAv.Checked = True Then
                For i As Integer = 0 To Me.lHoraires.Rows.Count - 1
                    ' Rows where either cell is empty are skipped, including the grid's blank
                    ' entry row.
                    If (Me.lHoraires("DebH", i).Value <> "") AndAlso (Me.lHoraires("FinH", i).Value <> "") Then
                        Dim h As String = CStr(Me.lHoraires("DebH", i).Value)
                        'vérification du format de l'heure
                        Dim resuH As Integer
                        ' A valid time has exactly five characters, a colon at index 2 and
                        ' integers on both sides. So "08:30" passes, while "8:30" fails on length.
                        If h.Length <> 5 OrElse h.Substring(2, 1) <> ":" OrElse ((Not Integer.TryParse(h.Substring(0, 2), resuH)) OrElse (Not Integer.TryParse(h.Substring(3, 2), resuH))) Then
                            MsgBox("Le format des heures doit être HH:mm", MsgBoxStyle.Exclamation, Me.Text)
                            Exit Sub
                        End If
                        If SPlanifTime <> "" Then
                            SPlanifTime += "|"
                        End If
                        SPlanifTime += h + "-"
                        h = CStr(Me.lHoraires("FinH", i).Value)
                        'vérification du format de l'heure
                        If h.Length <> 5 OrElse h.Substring(2, 1) <> ":" OrElse ((Not Integer.TryParse(h.Substring(0, 2), resuH)) OrElse (Not Integer.TryParse(h.Substring(3, 2), resuH))) Then
                            MsgBox("Le format des heures doit être HH:mm", MsgBoxStyle.Exclamation, Me.Text)
                            Exit Sub
                        End If
                        SPlanifTime += h
                    End If

                Next
            Else
                ' Without advanced settings, weekdays and times are cleared even if items are
                ' still checked in the list.
                SPlanifTime = ""
                SDays = ""
            End If
            Me.Prop.ExecutionType = ExecutionProperties.Exec_Type.Regulier
            Me.Prop.FreqScan = CInt(Me.tFreqScan.Text)
            ' The unit is mapped back from the combo text. Text matching none of the three cases
            ' leaves ExecIntervalType unchanged.
            Select Case Me.cInterval.Text
                Case "heures"
                    Me.Prop.ExecIntervalType = ExecutionProperties.Interval_Type.heures
                Case "minutes"
                    Me.Prop.ExecIntervalType = ExecutionProperties.Interval_Type.minutes
                Case "secondes"
                    Me.Prop.ExecIntervalType = ExecutionProperties.Interval_Type.secondes
            End Select
            Me.Prop.ExecPlanifDay = SDays
            Me.Prop.PlanifTime = SPlanifTime
        Else
            Dim SPlanifTime As String = ""
            For i As Integer = 0 To Me.lHoraires.Rows.Count - 1
                ' Planned mode reads only the DebH column, and blank cells are skipped.
                If Me.lHoraires("DebH", i).Value <> "" Then
                    Dim h As String = CStr(Me.lHoraires("DebH", i).Value)
                    'vérification du format de l'heure
                    Dim resuH As Integer
                    If h.Length <> 5 OrElse h.Substring(2, 1) <> ":" OrElse ((Not Integer.TryParse(h.Substring(0, 2), resuH)) OrElse (Not Integer.TryParse(h.Substring(3, 2), resuH))) Then
                        MsgBox("Le format des heures doit être HH:mm", MsgBoxStyle.Exclamation, Me.Text)
                        Exit Sub
                    End If
                    If SPlanifTime <> "" Then
                        SPlanifTime += "|"
                    End If
                    SPlanifTime += h
                End If
            Next
            ' At least one time is required for every planned type.
            If SPlanifTime = "" Then
                MsgBox("Veuillez définir au moins une heure d'exécution", MsgBoxStyle.Exclamation, Me.Text)
                Exit Sub
            Else
                Select Case Me.cPlanifName.Text
                    Case "chaque jour"
                        Me.cPlanifName.Text = "chaque jour"
                        Me.Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour
                    Case "chaque mois"
                        SDays = ""
                        ' Splits on commas, trims each piece and skips blanks. Each remaining
                        ' piece must consist only of digits and lie between 1 and 31. For example,
                        ' " 1, 15,,31" becomes "1|15|31" once the trailing pipe is removed, while
                        ' "0" or "32" is rejected.
                        For i As Integer = 0 To Me.tPlanifDays.Text.Split(",").Length - 1
                            Dim j As String = Me.tPlanifDays.Text.Split(",")(i).Trim
                            Dim Jour As Integer
                            If j <> "" Then
                                If Objets.StrOnlyNums(j, False, False, False) <> j OrElse Not Integer.TryParse(j, Jour) OrElse Jour < 1 OrElse Jour > 31 Then
                                    MsgBox("Veuillez définir des jours d'exécution valides (séparés par des vigules)", MsgBoxStyle.Exclamation, Me.Text)
                                    Exit Sub
                                Else
                                    SDays += j + "|"
                                End If
                            End If
                        Next
                        If SDays <> "" Then
                            SDays = SDays.Substring(0, SDays.Length - 1)
                        End If
                        ' This catches input made only of commas or spaces, where every piece was
                        ' skipped.
                        If SDays = "" Then
                            MsgBox("Veuillez définir des jours d'exécution valides (séparés par des vigules)", MsgBoxStyle.Exclamation, Me.Text)
                            Exit Sub
                        Else
                            Me.Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_mois
                        End If
                    Case "chaque semaine"
                        ' Weekly mode reuses SDays built from lWeekDays at the start of this
                        ' method.
                        If SDays = "" Then
                            MsgBox("Veuillez définir des jours d'exécution", MsgBoxStyle.Exclamation, Me.Text)
                            Exit Sub
                        Else
                            Me.Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_semaine
                        End If
                    Case "une fois"
                        Me.Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Une_fois
                        ' For a single run, SDays takes the picker's date value, which is stored
                        ' into ExecPlanifDay.
                        SDays = Me.cPlanifUneFois_Date.Value
                End Select
            End If
            Me.Prop.ExecutionType = ExecutionProperties.Exec_Type.Planifié
            Me.Prop.ExecPlanifDay = SDays
            Me.Prop.PlanifTime = SPlanifTime
        End If

        ' The flag must be set before Close, because FormClosing reads it to choose OK.
        Me.ValideReturn = True
        Me.Close()

    End Sub
End Class
