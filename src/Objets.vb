''' <summary>
''' Fonctions utilitaires partagées : chaînes, collections, et mémorisation de la taille et de la
''' position des fenêtres entre deux exécutions.
''' </summary>
Public Class Objets

    Private Const NomApplication As String = "ObsaTix"

    Public Shared Function Is64BitProcess() As Boolean
        Return Environment.Is64BitProcess
    End Function

    ''' <summary>
    ''' Chaîne d'une valeur : "" pour Nothing et DBNull.
    ''' </summary>
    Public Shared Function GetStr(pValeur As Object, pTrim As Boolean) As String
        If pValeur Is Nothing OrElse IsDBNull(pValeur) Then Return ""
        If pTrim Then Return pValeur.ToString.Trim
        Return pValeur.ToString
    End Function

    ''' <summary>
    ''' Texte utilisable entre apostrophes dans un littéral SQL : les apostrophes sont doublées.
    ''' </summary>
    Public Shared Function StrClean(pTexte As String, pTrim As Boolean) As String
        If pTrim Then pTexte = pTexte.Trim
        Return pTexte.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Ne garde que les chiffres, et sur demande le séparateur décimal (point ou virgule), le signe
    ''' moins et les espaces.
    ''' </summary>
    Public Shared Function StrOnlyNums(pTexte As String, pGarderDecimale As Boolean, pGarderSigne As Boolean, pGarderEspaces As Boolean) As String
        Dim Resultat As New System.Text.StringBuilder
        For Each c As Char In pTexte
            If Char.IsDigit(c) OrElse (pGarderDecimale AndAlso (c = "."c OrElse c = ","c)) OrElse (pGarderSigne AndAlso c = "-"c) OrElse (pGarderEspaces AndAlso c = " "c) Then Resultat.Append(c)
        Next
        Return Resultat.ToString
    End Function

    ''' <summary>
    ''' Nom de champ utilisable comme nom de colonne : lettres, chiffres et "_", les espaces
    ''' intérieurs devenant "_". Vide quand il ne reste rien d'utilisable.
    ''' </summary>
    Public Shared Function CleanNomChamp(pNomChamp As String) As String
        Dim Resultat As New System.Text.StringBuilder
        For Each c As Char In GetStr(pNomChamp, True)
            If Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = " "c Then Resultat.Append(c)
        Next
        Return Resultat.ToString.Trim.Replace(" ", "_")
    End Function

    ''' <summary>
    ''' Texte d'une réponse rendu acceptable par XmlDocument.InnerXml : rien avant la première balise
    ''' (marque d'ordre d'octets...), aucun caractère interdit en XML, et sur demande sans la
    ''' déclaration &lt;?xml ...?&gt;.
    ''' </summary>
    Public Shared Function StrCleanInnerXML(pXml As String, pSansDeclaration As Boolean) As String
        Dim Resultat As New System.Text.StringBuilder
        If pXml.IndexOf("<") > 0 Then pXml = pXml.Substring(pXml.IndexOf("<"))
        If pSansDeclaration AndAlso pXml.StartsWith("<?xml") Then pXml = pXml.Substring(pXml.IndexOf("?>") + 2)
        For Each c As Char In pXml
            If System.Xml.XmlConvert.IsXmlChar(c) OrElse Char.IsSurrogate(c) Then Resultat.Append(c)
        Next
        Return Resultat.ToString
    End Function

    Public Shared Sub CopyCol(pSource As Collection, pDestination As Collection)
        For Each Element In pSource
            pDestination.Add(Element)
        Next
    End Sub

    ''' <summary>
    ''' Restaure la position et la taille d'une fenêtre enregistrées par WinFormSaveSizePos, sous le
    ''' nom de la fenêtre suivi de pSuffixe. Rien ne change pour une fenêtre jamais enregistrée.
    ''' </summary>
    Public Shared Sub WinFormLoadSizePos(pForm As Form, pSuffixe As String, pPositionSeule As Boolean)
        Dim Section As String = pForm.Name & pSuffixe
        Dim Gauche As String = GetSetting(NomApplication, Section, "Left")
        If Gauche = "" Then Exit Sub
        pForm.StartPosition = FormStartPosition.Manual
        pForm.Location = New Drawing.Point(CInt(Gauche), CInt(GetSetting(NomApplication, Section, "Top")))
        If Not pPositionSeule Then pForm.Size = New Drawing.Size(CInt(GetSetting(NomApplication, Section, "Width")), CInt(GetSetting(NomApplication, Section, "Height")))
    End Sub

    Public Shared Sub WinFormSaveSizePos(pForm As Form, pSuffixe As String, pPositionSeule As Boolean)
        Dim Section As String = pForm.Name & pSuffixe
        SaveSetting(NomApplication, Section, "Left", pForm.Left.ToString)
        SaveSetting(NomApplication, Section, "Top", pForm.Top.ToString)
        If pPositionSeule Then Exit Sub
        SaveSetting(NomApplication, Section, "Width", pForm.Width.ToString)
        SaveSetting(NomApplication, Section, "Height", pForm.Height.ToString)
    End Sub

    ''' <summary>
    ''' Enregistre la largeur de chaque colonne de la grille (ou des seules colonnes visibles), sous
    ''' le nom de la fenêtre et de la grille suivi de pSuffixe, une clé par nom de colonne.
    ''' </summary>
    Public Shared Sub DGVSaveColsSize(pForm As Form, pDGV As DataGridView, pSuffixe As String, pVisiblesSeules As Boolean)
        For Each Colonne As DataGridViewColumn In pDGV.Columns
            If Colonne.Visible OrElse Not pVisiblesSeules Then SaveSetting(NomApplication, pForm.Name & "." & pDGV.Name & pSuffixe, Colonne.Name, Colonne.Width.ToString)
        Next
    End Sub

End Class
