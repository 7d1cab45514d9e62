Imports System.Runtime.Serialization

''' <summary>
''' Serialization goes only through GetObjectData and the matching New(info, context) constructor,
''' so any field added here must be written and read under the same key in both.
''' </summary>
<System.Serializable()> _
    Public Class ExecutionProperties
        Implements System.Runtime.Serialization.ISerializable

        Public LastExecution As DateTime
        ''' <summary>
        ''' Backing flag for ExecutionType: True means a calendar schedule (ExecPlanifType,
        ''' ExecPlanifDay, PlanifTime), False means a repeating interval (FreqScan with
        ''' ExecIntervalType).
        ''' </summary>
        Private IsPlanif As Boolean = False
        ''' <summary>
        ''' Together with Freqtype "heure", a new instance describes a run every 12 hours.
        ''' </summary>
        Public FreqScan As Integer = 12
        ''' <summary>
        ''' Stored as a singular French word; ToString appends "s" to it, so "heure" prints as
        ''' "heures".
        ''' </summary>
        Private Freqtype As String = "heure"
        Private PlanifType As String
        ''' <summary>
        ''' Pipe-separated list; in schedule mode each item is a time, and in interval mode each
        ''' item is a "start-end" range that ToString splits on "-".
        ''' </summary>
        Public PlanifTime As String

        ''' <summary>
        ''' Holds a Date for a one-time schedule and a pipe-separated String otherwise; ToString
        ''' calls Split on it through late binding, so it must be a String in the weekly, monthly
        ''' and interval cases.
        ''' </summary>
        Private PlanifLe As Object

        Public Enum Exec_Type
            Planifié = 1
            Regulier = 2
        End Enum

        Public Property ExecutionType() As Exec_Type
            Get
                If IsPlanif Then
                    Return Exec_Type.Planifié
                Else
                    Return Exec_Type.Regulier
                End If
            End Get
            Set(ByVal value As Exec_Type)
                If value = Exec_Type.Planifié Then
                    IsPlanif = True
                Else
                    IsPlanif = False
                End If
            End Set
        End Property

        Public Enum Interval_Type
            secondes = 1
            minutes = 2
            heures = 3
        End Enum

        Public Property ExecIntervalType() As Interval_Type
            Get
                ' A Freqtype that matches none of these strings leaves the getter without a
                ' Return, so it yields 0, which is no Interval_Type member.
                Select Case Freqtype
                    Case "minute"
                        Return Interval_Type.minutes
                    Case "heure"
                        Return Interval_Type.heures
                    Case "seconde"
                        Return Interval_Type.secondes
                End Select
            End Get
            Set(ByVal value As Interval_Type)
                Select Case value
                    Case Interval_Type.minutes
                        Freqtype = "minute"
                    Case Interval_Type.heures
                        Freqtype = "heure"
                    Case Interval_Type.secondes
                        Freqtype = "seconde"

                End Select
            End Set
        End Property

        Public Enum Planif_Type
            Une_fois = 1
            Chaque_mois = 2
            Chaque_jour = 3
            Chaque_semaine = 4
        End Enum

        Public Property ExecPlanifType() As Planif_Type
            Get
                ' PlanifType starts as Nothing, so before any assignment this getter returns 0
                ' rather than a Planif_Type member.
                Select Case PlanifType
                    Case "une fois"
                        Return Planif_Type.Une_fois
                    ' The text "chaque semaines" must be identical in the getter and the setter,
                    ' because serialized data stores this string and not the enum value.
                    Case "chaque semaines"
                        Return Planif_Type.Chaque_semaine
                    Case "chaque mois"
                        Return Planif_Type.Chaque_mois
                    Case "chaque jour"
                        Return Planif_Type.Chaque_jour
                End Select
            End Get
            Set(ByVal value As Planif_Type)
                Select Case value
                    Case Planif_Type.Une_fois
                        PlanifType = "une fois"
                    Case Planif_Type.Chaque_semaine
                        PlanifType = "chaque semaines"
                    Case Planif_Type.Chaque_mois
                        PlanifType = "chaque mois"
                    Case Planif_Type.Chaque_jour
                        PlanifType = "chaque jour"

                End Select
            End Set
        End Property

        Public Property ExecPlanifDay() As Object
            Get
                Return PlanifLe
            End Get
            Set(ByVal value As Object)
                PlanifLe = value
            End Set
        End Property

        ''' <summary>
        ''' An exception stops any further keys from being added and is only printed to the debug
        ''' output.
        ''' </summary>
        Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
            Try
                info.AddValue("LastExecution", Me.LastExecution)
                info.AddValue("IsPlanif", Me.IsPlanif)
                info.AddValue("FreqScan", Me.FreqScan)
                info.AddValue("Freqtype", Me.Freqtype)

                info.AddValue("PlanifType", Me.PlanifType)
                info.AddValue("PlanifTime", Me.PlanifTime)
                info.AddValue("PlanifLe", Me.PlanifLe)
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Exceptions are printed to the debug output and swallowed, so fields after the failing
        ''' key keep their initializer values.
        ''' </summary>
        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Try
                Me.LastExecution = info.GetDateTime("LastExecution")
                Me.IsPlanif = info.GetBoolean("IsPlanif")
                Me.FreqScan = info.GetInt32("FreqScan")
                Me.Freqtype = info.GetString("Freqtype")
                Me.PlanifType = info.GetString("PlanifType")
                Me.PlanifTime = info.GetString("PlanifTime")

                ' ExecPlanifType reads PlanifType, so this test depends on PlanifType having been
                ' restored on the line above; the branch picks the type that matches what
                ' GetObjectData stored for PlanifLe.
                If Me.IsPlanif AndAlso Me.ExecPlanifType = Planif_Type.Une_fois Then
                    Me.PlanifLe = info.GetDateTime("PlanifLe")
                Else
                    Me.PlanifLe = info.GetString("PlanifLe")
                End If

            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try

        End Sub

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The SoapFormatter calls GetObjectData, and the stream bytes are then decoded as UTF-8 to
        ''' give the SOAP XML text.
        ''' </summary>
        Public Function ToXML() As String
            Dim memStr As New System.IO.MemoryStream

            Dim SoapFormatter1 As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter

            SoapFormatter1.Serialize(memStr, Me)

            Return System.Text.Encoding.UTF8.GetString(memStr.ToArray())
        End Function

        Public Shared Function FromXML(ByVal sXML As String) As ExecutionProperties
            Try
                Dim SoapFormatter1 As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
                ' The buffer is sized to the exact UTF-8 byte count, so GetBytes fills it
                ' completely with the encoded string.
                Dim bytArray As Byte() = New Byte(System.Text.Encoding.UTF8.GetByteCount(sXML) - 1) {}

                System.Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, bytArray, 0)

                Dim memStr As New IO.MemoryStream(bytArray)

                SoapFormatter1.TypeFormat = Runtime.Serialization.Formatters.FormatterTypeStyle.XsdString

                Return CType(SoapFormatter1.Deserialize(memStr), ExecutionProperties)
            Catch ex As Exception
                ' Any failure, including malformed XML, yields a default instance (regular mode,
                ' every 12 hours) instead of an exception.
                Return New ExecutionProperties
            End Try
        End Function

        ''' <summary>
        ''' Builds a French description. For example, a weekly schedule with PlanifLe "lundi|mardi"
        ''' and PlanifTime "08:00|14:00" gives "Chaque semaine le(s) lundi,mardi à 08:00,14:00".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim DetailedReturnValue As String = ""


            If Me.IsPlanif Then

                Select Case Me.ExecPlanifType
                Case Planif_Type.Chaque_jour
                    DetailedReturnValue = "Chaque jour"
                Case Planif_Type.Chaque_mois
                    DetailedReturnValue = "Chaque mois"
                Case Planif_Type.Chaque_semaine
                    DetailedReturnValue = "Chaque semaine"
                Case Planif_Type.Une_fois
                    ' For one-time schedules, CDate requires ExecPlanifDay to hold a date or a
                    ' value convertible to one.
                    DetailedReturnValue = "Une fois le " & Format(CDate(ExecPlanifDay), "dd/MM/yyyy")
                End Select

                If Me.ExecPlanifType = Planif_Type.Chaque_mois Or Me.ExecPlanifType = Planif_Type.Chaque_semaine Then
                    Dim iNbVal As Integer = Me.PlanifLe.Split("|").Length
                    DetailedReturnValue &= " le(s) "

                    Dim ItemVal As String

                    For iCptVal As Integer = 0 To iNbVal - 1
                        ItemVal = Me.PlanifLe.Split("|")(iCptVal)
                        DetailedReturnValue &= ItemVal & ","
                    Next

                    ' Removes the comma appended after the last item.
                    DetailedReturnValue = DetailedReturnValue.Substring(0, DetailedReturnValue.Length - 1)
                End If
                DetailedReturnValue &= " à "

                Dim iPlanifIt As Integer = Split(Me.PlanifTime, "|").Length
                Dim ItemVal1 As String
                For iCptVal As Integer = 0 To iPlanifIt - 1
                    ItemVal1 = Split(Me.PlanifTime, "|")(iCptVal)
                    DetailedReturnValue &= ItemVal1 & ","
                Next

                DetailedReturnValue = DetailedReturnValue.Substring(0, DetailedReturnValue.Length - 1)

            Else

                ' Example: FreqScan 12 with Freqtype "heure" gives "Toutes les 12 heures".
                DetailedReturnValue = "Toutes les " & Me.FreqScan.ToString & " " & Me.Freqtype & "s"

                If Not Me.PlanifLe Is Nothing AndAlso Not Me.PlanifLe.ToString = "" Then
                    Dim iNbVal As Integer = Me.PlanifLe.Split("|").Length
                    DetailedReturnValue &= " les "

                    Dim ItemVal As String

                    For iCptVal As Integer = 0 To iNbVal - 1
                        ItemVal = Me.PlanifLe.Split("|")(iCptVal)
                        DetailedReturnValue &= ItemVal & ","
                    Next

                    DetailedReturnValue = DetailedReturnValue.Substring(0, DetailedReturnValue.Length - 1)
                End If

                ' In VB, Nothing compares equal to "", so an unset PlanifTime also skips the time
                ' ranges.
                If Me.PlanifTime <> "" Then
                    Dim iPlanifIt As Integer = Me.PlanifTime.Split("|").Length
                    Dim ItemVal As String
                    Dim StartHourVal As String
                    Dim EndHourVal As String

                    DetailedReturnValue &= " de "

                    For iCptVal As Integer = 0 To iPlanifIt - 1
                        ItemVal = Me.PlanifTime.Split("|")(iCptVal)

                        StartHourVal = ItemVal.Split("-")(0)
                        ' Each item must contain "-", otherwise index 1 is out of range and the
                        ' exception reaches the caller.
                        EndHourVal = ItemVal.Split("-")(1)

                        DetailedReturnValue &= StartHourVal & " à " & EndHourVal & " et de "
                    Next

                    ' Cuts the trailing " et de " (7 characters); for example,
                    ' "08:00-12:00|14:00-18:00" ends as " de 08:00 à 12:00 et de 14:00 à 18:00".
                    DetailedReturnValue = DetailedReturnValue.Substring(0, DetailedReturnValue.Length - 7)

                End If
            End If

            Return DetailedReturnValue
        End Function
    End Class
