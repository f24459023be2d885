''' <summary>
''' What is known about the browser of a window, taken from its User-Agent when the window opens.
''' </summary>
Public Class WindowInfo

    Private ReadOnly mType As DeviceType

    Friend Sub New(rUserAgent As String)
        Dim strAgent As String = If(rUserAgent, "")
        If strAgent = "" Then
            mType = DeviceType.Unknown
        ElseIf strAgent.IndexOf("iPad", StringComparison.OrdinalIgnoreCase) >= 0 OrElse strAgent.IndexOf("Tablet", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               (strAgent.IndexOf("Android", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso strAgent.IndexOf("Mobile", StringComparison.OrdinalIgnoreCase) < 0) Then
            ' Android tablets leave "Mobile" out of their User-Agent.
            mType = DeviceType.Tablet
        ElseIf strAgent.IndexOf("Mobi", StringComparison.OrdinalIgnoreCase) >= 0 OrElse strAgent.IndexOf("iPhone", StringComparison.OrdinalIgnoreCase) >= 0 Then
            mType = DeviceType.Phone
        Else
            mType = DeviceType.Desktop
        End If
    End Sub

    ''' <summary>
    ''' Phone, Tablet, Desktop, or Unknown when the browser sent no User-Agent.
    ''' </summary>
    Public ReadOnly Property Type As DeviceType
        Get
            Return mType
        End Get
    End Property

End Class
