''' <summary>
''' Escape and Enter reach btnCancel and btnOK through IsCancel and IsDefault.
''' </summary>
Public Class windowSelectTransportLocation

End Class
