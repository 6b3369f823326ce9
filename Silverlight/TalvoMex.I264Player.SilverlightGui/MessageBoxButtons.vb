''' <summary>
''' Each button value is its own bit, so several can be combined, for example OK Or Cancel gives
''' 1056; None is 0.
''' </summary>
<Flags()>
Public Enum MessageBoxButtons
    None = 0
    CustomButton1 = 1
    CustomButton2 = 2
    CustomButton3 = 4
    CustomButton4 = 8
    CustomButton5 = 16
    OK = 32
    Abort = 64
    Retry = 128
    Yes = 256
    No = 512
    Cancel = 1024
End Enum
