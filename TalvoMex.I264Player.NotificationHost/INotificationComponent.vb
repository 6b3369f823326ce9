''' <summary>
''' Component that NotificationLauncher starts by type; Run takes command-line arguments and returns
''' an integer.
''' </summary>
Public Interface INotificationComponent
    Function Run(ByVal args() As String) As Integer
End Interface
