''' <summary>
''' Flag values where AfterBoth (3) is Enter Or Exit and BeforeBoth (12) is BeforeEnter Or
''' BeforeExit.
''' </summary>
<Flags()>
Public Enum FullScreenIsActiveChangedTriggerFiresOn
    Enter = 1
    [Exit] = 2
    BeforeEnter = 4
    BeforeExit = 8
    AfterBoth = 3
    BeforeBoth = 12
    All = Enter Or [Exit] Or BeforeEnter Or BeforeExit
End Enum
