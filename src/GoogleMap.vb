' Geocodes a free-text address by querying the Google Maps geocoding XML endpoint and returning
' the parsed response. Callers fetch once with GetGeoCodeXML, check XMLGetStatus for OK, and then
' read the coordinates of the first result. The reader functions never throw: a missing node
' yields INVALID_XML or "0".
Imports System
Imports System.Net
Imports System.Xml

Public Class GoogleMap

#Region "GEOCODAGE"

    Public Shared Function GetGeoCodeXML(pAdresse As String) As Xml.XmlDocument
        Dim Xml As New Xml.XmlDocument
        ' The address is URL-encoded so that spaces, accents and ampersands stay inside the
        ' address parameter.
        Dim request As String = "http://maps.googleapis.com/maps/api/geocode/xml?address=" & _
                 System.Web.HttpUtility.UrlEncode(pAdresse) & _
                 "&sensor=false"
        Dim wr As HttpWebRequest = WebRequest.Create(request)
        ' The timeout is 3000 ms; a timeout or HTTP error raises a WebException from GetResponse,
        ' which is not caught here.
        wr.Timeout = 3000
        Dim StrXml As String
        ' Disposing the response, even when reading fails, frees its connection; Mono lets only
        ' two stay open per host.
        Using wrp As HttpWebResponse = wr.GetResponse()
            ' Get the stream associated with the response.
            Dim receiveStream As IO.Stream = wrp.GetResponseStream()
            ' The body is always decoded as ISO-8859-1, whatever charset the response declares.
            Using readStream As New IO.StreamReader(receiveStream, System.Text.Encoding.GetEncoding("iso-8859-1"))
                StrXml = readStream.ReadToEnd()
            End Using
        End Using
        StrXml = StrXml.Trim()
        ' Setting InnerXml parses the cleaned text and throws XmlException if it is still
        ' malformed.
        Xml.InnerXml = Objets.StrCleanInnerXML(StrXml, False)

        Return Xml
    End Function


    Public Shared Function XMLGetStatus(pXML As Xml.XmlDocument) As enXMLStatus
        Try
            Dim strStatut As String = pXML.SelectSingleNode("/GeocodeResponse/status").FirstChild.Value
            Select Case strStatut
                Case "OK"
                    Return enXMLStatus.OK
                Case "ZERO_RESULTS"
                    Return enXMLStatus.ZERO_RESULTS
                Case "OVER_QUERY_LIMIT"
                    Return enXMLStatus.OVER_QUERY_LIMIT
                Case "REQUEST_DENIED"
                    Return enXMLStatus.REQUEST_DENIED
                Case "INVALID_REQUEST"
                    Return enXMLStatus.INVALID_REQUEST
                Case Else
                    Return enXMLStatus.INVALID_XML
            End Select
        Catch ex As Exception
            ' Any failure reading the status, such as a missing status node or a Nothing document,
            ' maps to INVALID_XML instead of throwing, as does a status not listed above.
            Return enXMLStatus.INVALID_XML
        End Try
    End Function

    Public Shared Function XMLGetLatitude(pXML As Xml.XmlDocument) As String
        Try
            ' On a ZERO_RESULTS reply there is no result node, so FirstChild on Nothing throws and
            ' "0" is returned. The value stays text, so converting it to a number is left to the
            ' caller.
            Return pXML.SelectSingleNode("/GeocodeResponse/result/geometry/location/lat").FirstChild.Value
        Catch ex As Exception
            Return "0"
        End Try
    End Function

    Public Shared Function XMLGetLongitude(pXML As Xml.XmlDocument) As String
        Try
            Return pXML.SelectSingleNode("/GeocodeResponse/result/geometry/location/lng").FirstChild.Value
        Catch ex As Exception
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' The first five members mirror the service's status strings, and INVALID_XML covers any
    ''' unreadable or unlisted status.
    ''' </summary>
    Public Enum enXMLStatus
        OK
        ZERO_RESULTS
        OVER_QUERY_LIMIT
        REQUEST_DENIED
        INVALID_REQUEST
        INVALID_XML
    End Enum

#End Region

End Class
