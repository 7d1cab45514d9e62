Imports ObsaTix
Imports ObsaTix.ExecutionProperties

''' <summary>
''' Tests how ExecutionProperties turns a schedule into French text and XML, and what it does with
''' text that is not XML.
''' </summary>
Public Class PlanificationTests

    ''' <summary>
    ''' pJours is typed Object because a one-time schedule passes a Date, while the other kinds pass
    ''' days joined by "|".
    ''' </summary>
    Private Shared Function Planifie(pType As Planif_Type, pJours As Object, pHeures As String) As ExecutionProperties
        Return New ExecutionProperties With {.ExecutionType = Exec_Type.Planifié, .ExecPlanifType = pType, .ExecPlanifDay = pJours, .PlanifTime = pHeures}
    End Function

    <Fact>
    Public Sub DecritChaqueSorteDePlanification()
        ' A new object reads as every 12 hours, the same defaults FromXML returns below: FreqScan
        ' 12 in Interval_Type.heures.
        Assert.Equal("Toutes les 12 heures", New ExecutionProperties().ToString)
        ' In a regular schedule, the "|" between days becomes a comma, and each "start-end" range
        ' becomes "de start à end", with ranges joined by " et ".
        Dim Reguliere As New ExecutionProperties With {.FreqScan = 10, .ExecIntervalType = Interval_Type.minutes, .ExecPlanifDay = "Lundi|Mardi", .PlanifTime = "08:00-12:00|14:00-18:00"}
        Assert.Equal("Toutes les 10 minutes les Lundi,Mardi de 08:00 à 12:00 et de 14:00 à 18:00", Reguliere.ToString)
        Assert.Equal("Chaque jour à 08:00,20:00", Planifie(Planif_Type.Chaque_jour, "", "08:00|20:00").ToString)
        Assert.Equal("Chaque semaine le(s) Lundi,Jeudi à 08:00", Planifie(Planif_Type.Chaque_semaine, "Lundi|Jeudi", "08:00").ToString)
        Assert.Equal("Chaque mois le(s) 1,15 à 08:00", Planifie(Planif_Type.Chaque_mois, "1|15", "08:00").ToString)
        ' #3/5/2021# is a VB date literal in month/day order, so it is 5 March and prints as
        ' 05/03/2021.
        Assert.Equal("Une fois le 05/03/2021 à 08:00", Planifie(Planif_Type.Une_fois, #3/5/2021#, "08:00").ToString)
    End Sub

    <Fact>
    Public Sub EnregistreEnXML()
        Dim Xml As New Xml.XmlDocument
        ' Builds "1|2|…|31": 9 one-digit days, 22 two-digit days and 30 separators, so 83
        ' characters, the longest monthly list.
        Dim Jours As String = String.Join("|", Enumerable.Range(1, 31))
        Dim Texte As String = Planifie(Planif_Type.Chaque_mois, Jours, "08:00").ToXML()
        ' Rien après le XML : ni octets nuls ni reste du tampon.
        Assert.Equal(">"c, Texte.TrimEnd().Last())
        ' LoadXml throws on text that is not well-formed, so a clean parse is itself part of the
        ' check.
        Xml.LoadXml(Texte)
        Assert.Equal(Jours, Xml.GetElementsByTagName("PlanifLe")(0).InnerText)
        ' The schedule type is written as the label "chaque mois", not the enum name Chaque_mois.
        Assert.Equal("chaque mois", Xml.GetElementsByTagName("PlanifType")(0).InnerText)
    End Sub

    <Fact>
    Public Sub UnTexteQuiNEstPasDuXMLDonneUnObjetParDefaut()
        Dim Prop = FromXML("pas du XML")
        Assert.Equal(Exec_Type.Regulier, Prop.ExecutionType)
        Assert.Equal(12, Prop.FreqScan)
        Assert.Equal(Interval_Type.heures, Prop.ExecIntervalType)
    End Sub

End Class
