' STAND-IN: remplace le serveur de géocodage de Google (maps.googleapis.com), hors d'atteinte ici.
' Serveur HTTP sur 127.0.0.1, joint comme proxy HTTP (http_proxy=http://127.0.0.1:PORT) : il lit
' le paramètre address de la requête, le cherche dans places.txt (adresse; latitude; longitude) et
' répond dans le XML du géocodage : OK avec le lieu, ZERO_RESULTS pour une adresse inconnue,
' INVALID_REQUEST pour une adresse vide.
' Usage : mono geocoder.exe PORT
Imports System.Net
Imports System.Net.Sockets

Module Geocoder

    Sub Main(args As String())
        Dim Ecoute As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Ecoute.Start()
        Do
            Using Client As TcpClient = Ecoute.AcceptTcpClient()
                Try
                    Repondre(Client.GetStream())
                Catch ex As Exception
                    Console.Error.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Repondre(pFlux As Stream)
        Dim Lecteur As New StreamReader(pFlux)
        ' "GET http://maps.googleapis.com/maps/api/geocode/xml?address=...&sensor=false HTTP/1.1"
        Dim Url As String = Lecteur.ReadLine().Split(" "c)(1)
        While Lecteur.ReadLine() <> ""
        End While
        Dim Adresse As String = Web.HttpUtility.ParseQueryString(New Uri(Url).Query)("address")
        Dim Reponse As New XElement("GeocodeResponse")
        If String.IsNullOrWhiteSpace(Adresse) Then
            Reponse.Add(New XElement("status", "INVALID_REQUEST"))
        Else
            Dim Lieu As String() = Chercher(Adresse.Trim)
            If Lieu Is Nothing Then
                Reponse.Add(New XElement("status", "ZERO_RESULTS"))
            Else
                Reponse.Add(New XElement("status", "OK"),
                            New XElement("result",
                                New XElement("formatted_address", Lieu(0)),
                                New XElement("geometry",
                                    New XElement("location",
                                        New XElement("lat", Lieu(1)),
                                        New XElement("lng", Lieu(2))))))
            End If
        End If
        Dim Corps As Byte() = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & Reponse.ToString())
        Dim Entete As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf &
            "Content-Type: application/xml; charset=UTF-8" & vbCrLf &
            "Content-Length: " & Corps.Length & vbCrLf &
            "Connection: close" & vbCrLf & vbCrLf)
        pFlux.Write(Entete, 0, Entete.Length)
        pFlux.Write(Corps, 0, Corps.Length)
    End Sub

    ''' <summary>
    ''' Le lieu (adresse; latitude; longitude) dont l'adresse est celle demandée, à la casse près.
    ''' </summary>
    Private Function Chercher(pAdresse As String) As String()
        For Each Ligne As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "places.txt"))
            Dim Lieu As String() = Ligne.Split(";"c)
            If Lieu.Length = 3 AndAlso String.Equals(Lieu(0).Trim, pAdresse, StringComparison.OrdinalIgnoreCase) Then
                Return New String() {Lieu(0).Trim, Lieu(1).Trim, Lieu(2).Trim}
            End If
        Next
        Return Nothing
    End Function

End Module
