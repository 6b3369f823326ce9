' Plain data holder for trial mode settings: an on/off flag and a time limit.
Namespace Profile
    Public Class TrialModeParameters
        Public Property Enabled As Boolean
        Public Property TimeLimit As Int32
    End Class
End Namespace
