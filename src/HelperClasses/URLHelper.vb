Namespace HelperClasses
    ''' <summary>
    ''' Builds the parcel tracking web address for a package number of a delivery service.
    ''' </summary>
    Public Class URLHelper

        ''' <summary>
        ''' "" when the delivery service is not known.
        ''' </summary>
        Public Shared Function getTrackingURL(ByVal packageNumber As String, ByVal deliveryService As String) As String
            Dim number As String = Uri.EscapeDataString(If(packageNumber, "").Trim)
            Select Case If(deliveryService, "").Trim.ToUpperInvariant
                Case "DHL"
                    Return "https://www.dhl.de/de/privatkunden/pakete-empfangen/verfolgen.html?piececode=" & number
                Case "DPD"
                    Return "https://tracking.dpd.de/status/de_DE/parcel/" & number
                Case "UPS"
                    Return "https://www.ups.com/track?loc=de_DE&tracknum=" & number
                Case "GLS"
                    Return "https://gls-group.eu/DE/de/paketverfolgung?match=" & number
                Case "HERMES"
                    Return "https://www.myhermes.de/empfangen/sendungsverfolgung/sendungsinformation/#" & number
                Case Else
                    Return ""
            End Select
        End Function

    End Class
End Namespace
