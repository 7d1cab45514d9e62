Imports ObsaTix
Imports ObsaTix.GoogleMap

''' <summary>
''' Le géocodeur de stubs/ est joint comme proxy HTTP (http_proxy, posé par tests/run.sh).
''' </summary>
Public Class GoogleMapTests

    <Fact>
    Public Sub GeocodeUneAdresse()
        Dim Xml = GetGeoCodeXML("Tour Eiffel, Paris")
        Assert.Equal(enXMLStatus.OK, XMLGetStatus(Xml))
        Assert.Equal("48.8583701", XMLGetLatitude(Xml))
        Assert.Equal("2.2944813", XMLGetLongitude(Xml))
    End Sub

    <Fact>
    Public Sub AdresseInconnueOuVide()
        Dim Xml = GetGeoCodeXML("Nulle part")
        Assert.Equal(enXMLStatus.ZERO_RESULTS, XMLGetStatus(Xml))
        Assert.Equal("0", XMLGetLatitude(Xml))
        Assert.Equal("0", XMLGetLongitude(Xml))
        Assert.Equal(enXMLStatus.INVALID_REQUEST, XMLGetStatus(GetGeoCodeXML("")))
        Assert.Equal(enXMLStatus.INVALID_XML, XMLGetStatus(Nothing))
        ' Un statut hors de la liste n'est pas un succès.
        Dim Inconnu As New Xml.XmlDocument
        Inconnu.LoadXml("<GeocodeResponse><status>UNKNOWN_ERROR</status></GeocodeResponse>")
        Assert.Equal(enXMLStatus.INVALID_XML, XMLGetStatus(Inconnu))
    End Sub

End Class
