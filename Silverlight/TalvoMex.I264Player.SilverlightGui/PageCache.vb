Imports System.Windows

''' <summary>
''' Represents a cache for pages.
''' </summary>
''' <remarks></remarks>
<Obsolete("Use MEF to access pages instead")> _
Public NotInheritable Class PageCache


    ''' <summary>
    ''' Keyed by the registration type, which may be a base type or interface of the stored page.
    ''' </summary>
    Private Shared _cache As New Dictionary(Of Type, FrameworkElement)

    ''' <summary>
    ''' Registers a page to the cache, does not raise if overrides the already registered page.
    ''' </summary>
    ''' <param name="page">The page to register.</param>
    ''' <param name="type">The type of the page. Must be an instance of </param>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <remarks></remarks>
    Public Shared Sub Register(page As FrameworkElement, type As Type)
        If page Is Nothing Then
            Throw New ArgumentNullException("page", "page is nothing.")
        End If
        If type Is Nothing Then
            Throw New ArgumentNullException("type", "type is nothing.")
        End If
        ' Ensures a later cast of the cached instance to the key type succeeds.
        If Not type.IsInstanceOfType(page) Then
            Throw New ArgumentException(String.Format("{0} is not instance of {1}", page.GetType().Name, type.Name), "page")
        End If
        ' Indexer assignment replaces any earlier page for this type instead of throwing.
        _cache(type) = page
    End Sub

    ''' <summary>
    ''' Registers a page to the cache, does not raise if overrides the already registered page. T is determinted by the caller.
    ''' </summary>
    ''' <typeparam name="T">The page to register.</typeparam>
    ''' <param name="page">The type of the page. Must be an instance of </param>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <exception cref="ArgumentException">page does not implements T.</exception>
    ''' <remarks></remarks>
    Public Shared Sub Register(Of T)(page As T)
        If page Is Nothing Then
            Throw New ArgumentNullException("page", "page is nothing.")
        End If
        ' T may be an interface, so the FrameworkElement check happens at run time.
        If Not TypeOf page Is FrameworkElement Then
            Throw New ArgumentException(String.Format("page must be a FrameworkElement."), "page")
        End If

        ' Going through CObj is needed because an unconstrained T cannot be cast directly to
        ' FrameworkElement.
        Register(CType(CObj(page), FrameworkElement), GetType(T))
    End Sub

    ''' <summary>
    ''' Registers a page to the cache, does not raise if overrides the already registered page. Type is determined by reflecting from <param name="page"></param>.
    ''' </summary>
    ''' <param name="page">The page to register.</param>
    ''' <exception cref="ArgumentNullException"></exception>
    ''' <remarks></remarks>
    Public Shared Sub Register(page As FrameworkElement)
        If page Is Nothing Then
            Throw New ArgumentNullException("page", "page is nothing.")
        End If
        ' Keys by the concrete runtime type, so a lookup by a base type will not find this page.
        Dim typeOfPage As Type = page.GetType()
        Register(page, typeOfPage)
    End Sub

    ''' <summary>
    ''' Gets an instance of the page for the given type. If the instance is already registered, just return it. Otherwise create an instance with Activator and then register it and finally returns it.
    ''' </summary>
    ''' <param name="type">The type of the instance. Must be derived from FrameworkElement.</param>
    ''' <returns>The page instance for the given type, maybe a newly created instance.</returns>
    ''' <exception cref="ArgumentNullException">type is nothing.</exception>
    ''' <remarks></remarks>
    Public Shared Function GetOrCreate(type As Type) As FrameworkElement
        If type Is Nothing Then
            Throw New ArgumentNullException("type", "type is nothing.")
        End If
        Dim result As FrameworkElement = Nothing
        If Not _cache.TryGetValue(type, result) Then
            ' Needs a public parameterless constructor; a type not derived from FrameworkElement
            ' fails the cast after the instance is created.
            result = CType(Activator.CreateInstance(type), FrameworkElement)
            ' Registers under the runtime type, which equals the requested type because Activator
            ' created exactly that type.
            Register(result)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Gets an instance of the page for the given type, the type determined by the caller. If the instance is already registered, just return it. Otherwise create an instance with Activator and then register it and finally returns it.
    ''' </summary>
    ''' <typeparam name="T">The type of the instance. Must be derived from FrameworkElement.</typeparam>
    ''' <returns>The page instance for the given type, maybe a newly created instance.</returns>
    ''' <exception cref="ArgumentNullException">type is nothing.</exception>
    ''' <remarks></remarks>
    Public Shared Function GetOrCreate(Of T)() As T
        ' Casts through Object so T need not be constrained to FrameworkElement.
        Return CType(CObj(GetOrCreate(GetType(T))), T)
    End Function

    ''' <summary>
    ''' Private so no instance is created; all members are shared.
    ''' </summary>
    Private Sub New()

    End Sub
End Class
