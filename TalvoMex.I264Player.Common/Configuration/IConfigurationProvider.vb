' Holds an enumerable set of component configurations that can be loaded from defaults, reloaded
' from or saved to a named file, and looked up by type.
Namespace Configuration

    Public Interface IConfigurationProvider
        Inherits IEnumerable(Of PlayerComponentConfigurationBase)

        Sub ReloadFromStorage(fileName As String)

        Sub Save(fileName As String)

        Sub LoadDefaultConfigurations()

        Function GetConfigurationObject(type As Type) As PlayerComponentConfigurationBase
    End Interface

End Namespace
