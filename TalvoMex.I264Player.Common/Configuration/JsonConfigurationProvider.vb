Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Namespace Configuration
''' <summary>
''' Keeps one configuration instance per runtime type. It fills them from a JSON defaults file and
''' then from a saved file, and writes them all back as one JSON array.
''' </summary>
Public Class JsonConfigurationProvider
    Inherits PlayerComponentBase
    Implements IConfigurationProvider

    ''' <summary>
    ''' Key for the call-context mark that identifies which reload installed the current
    ''' CreateObject handler.
    ''' </summary>
    Private Const THREAD_MARK_NAME As String = "JsonConfigurationProvider_ThreadMark"

    ''' <summary>
    ''' Keyed by runtime type, so each configuration class has at most one instance.
    ''' </summary>
    Private _cache As New Dictionary(Of Type, PlayerComponentConfigurationBase)

    ''' <summary>
    ''' Returns the cached instance, or creates and caches one with the type's parameterless
    ''' constructor, so repeated calls give the same object until the cache is cleared.
    ''' </summary>
    Public Function GetConfigurationObject(ByVal type As Type) As PlayerComponentConfigurationBase Implements IConfigurationProvider.GetConfigurationObject
        If type Is Nothing Then
            Throw New ArgumentNullException("type", "type is nothing.")
        End If

        Dim config As PlayerComponentConfigurationBase = Nothing
        SyncLock _cache
            If Not _cache.TryGetValue(type, config) Then
                config = CType(Activator.CreateInstance(type), PlayerComponentConfigurationBase)
                _cache(type) = config
            End If
        End SyncLock

        Return config
    End Function

    Public Sub Save(ByVal fileName As String) Implements IConfigurationProvider.Save
        Dim settings As New JsonSerializerSettings()
        ' Auto writes $type on each element because the array is typed as the base class; the
        ' reload reads these names back.
        settings.TypeNameHandling = TypeNameHandling.Auto
        settings.DefaultValueHandling = DefaultValueHandling.Include
        settings.ContractResolver = HookedDefaultContractResolver.Instance

        Dim content As String

        SyncLock _cache
            ' Serialized under the lock; the file itself is written afterwards, outside it.
            content = JsonConvert.SerializeObject(_cache.Values.ToArray(), Formatting.Indented, settings)
        End SyncLock

        Using writer As StreamWriter = File.CreateText(fileName)
            writer.WriteLine(content)
        End Using
    End Sub

    ''' <summary>
    ''' Marking the error handled lets deserialization skip a bad member and continue, so one broken
    ''' value does not discard the rest of the file.
    ''' </summary>
    Private Sub OnDeserializationError(ByVal sender As Object, ByVal e As Newtonsoft.Json.Serialization.ErrorEventArgs)
        Log.WarnFormat("Error while deserializing configurations, Member = {0}, Exception = {1}", e.ErrorContext.Member, e.ErrorContext.Error)
        e.ErrorContext.Handled = True
    End Sub


    ''' <summary>
    ''' Deserializes the file into the cache. While it runs, a CreateObject handler hands back any
    ''' instance already cached for the type being created, so the file's values are written into
    ''' existing objects. Example: defaults load into a fresh instance, the saved file then fills
    ''' that same instance, and settings absent from the saved file keep their default values.
    ''' </summary>
    Private Sub ReloadFromStorageImpl(ByVal fileName As String)
        Dim settings As New JsonSerializerSettings()
        settings.Error = AddressOf OnDeserializationError
        settings.DefaultValueHandling = DefaultValueHandling.Include
        ' All makes the reader honour $type names, so each element becomes its concrete
        ' configuration class.
        settings.TypeNameHandling = TypeNameHandling.All
        settings.MissingMemberHandling = MissingMemberHandling.Ignore
        settings.ContractResolver = HookedDefaultContractResolver.Instance

        ' The CreateObject event is Shared, so handlers from other reloads also see this
        ' deserialization; the fresh object stored in the call context lets each handler act only
        ' on its own call.
        Dim threadUniqueSlot As New Object()
        CallContext.SetData(THREAD_MARK_NAME, threadUniqueSlot)

        Dim createObjectHandler As EventHandler(Of CreateObjectEventArgs) = _
            Sub(sender As Object, e As CreateObjectEventArgs)
                ' Another handler has already supplied an object.
                If e.CreatedObject IsNot Nothing Then
                    Return
                End If

                If CallContext.GetData(THREAD_MARK_NAME) IsNot threadUniqueSlot Then
                    Return
                End If

                ' This runs inside DeserializeObject below, where this thread already holds the
                ' lock on _cache.
                If _cache.ContainsKey(e.Contract.UnderlyingType) Then
                    e.CreatedObject = _cache(e.Contract.UnderlyingType)
                End If
            End Sub
        AddHandler HookedDefaultContractResolver.CreateObject, createObjectHandler

        Try
            Dim configObjects As IEnumerable(Of PlayerComponentConfigurationBase)
            SyncLock _cache
                Try
                    configObjects = JsonConvert.DeserializeObject(Of IEnumerable(Of PlayerComponentConfigurationBase))(File.ReadAllText(fileName), settings)
                Finally
                    ' The mark is removed as soon as deserialization ends, even on failure.
                    CallContext.FreeNamedDataSlot(THREAD_MARK_NAME)
                End Try

                For Each config As PlayerComponentConfigurationBase In configObjects
                    Log.DebugFormat("Loaded configuration: {0}", config.GetType().Name)
                    ' A later entry of the same type replaces an earlier one.
                    _cache(config.GetType()) = config
                Next config
            End SyncLock
        Finally
            ' Removing the handler in Finally means a failed reload does not leave it attached to
            ' the Shared event.
            RemoveHandler HookedDefaultContractResolver.CreateObject, createObjectHandler
        End Try
    End Sub

    ''' <summary>
    ''' Always starts over from the defaults. A failure there is rethrown, while a failure in the
    ''' saved file is only logged, leaving the default instances, possibly with some saved values
    ''' already written into them.
    ''' </summary>
    Public Sub ReloadFromStorage(ByVal fileName As String) Implements IConfigurationProvider.ReloadFromStorage
        Try
            LoadDefaultConfigurations()
        Catch ex As Exception
            Log.WarnFormat("Failed to load default configuration: {0}", ex)
            Throw
        End Try

        If File.Exists(fileName) Then
            Try
                Log.InfoFormat("Loading saved configurations...")
                ReloadFromStorageImpl(fileName)

                If _cache.Count = 0 Then
                    Log.WarnFormat("No configuration is loaded.")
                End If
            Catch ex As Exception
                Log.WarnFormat("Failed to load saved configurations. Exception: {0}", ex)
            End Try
        End If
    End Sub

    Public Sub LoadDefaultConfigurations() Implements IConfigurationProvider.LoadDefaultConfigurations
        Log.InfoFormat("Loading default configurations...")
        SyncLock _cache
            ' Clearing first means every load creates new instances, so objects held from before
            ' are no longer the cached ones.
            _cache.Clear()
        End SyncLock
        ' The defaults file sits next to this assembly, not in the profile directory.
        Dim filePath As String = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "DefaultConfiguration.json")
        ReloadFromStorageImpl(filePath)
    End Sub

    ''' <summary>
    ''' Enumerates the cache's values directly; ShowConfigurationDialog walks the provider this way.
    ''' </summary>
    Private Function GetEnumerator() As IEnumerator(Of PlayerComponentConfigurationBase) Implements IEnumerable(Of PlayerComponentConfigurationBase).GetEnumerator
        Return _cache.Values.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class
End Namespace
