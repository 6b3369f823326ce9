''' <summary>
''' 播放列表项工厂
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class PlayListItemFactory
	Private Sub New()
	End Sub

	''' <summary>
	''' 具体工厂
	''' </summary>
	''' <remarks></remarks>
	Private Shared ReadOnly _concreteFactories As New Generic.Dictionary(Of String, IConcretePlayListItemFactory)(StringComparer.InvariantCultureIgnoreCase)

	''' <summary>
	''' 静态构造器
	''' </summary>
	''' <remarks></remarks>
	Shared Sub New()
		RegisterFactory("i264", 44264, New I264PlayListItemFactory())
		RegisterFactory("i264-local", 0, New I264LocalPlayListItemFactory())
		RegisterFactory("i264-direct", 0, New I264DirectPlayListItemFactory())
	End Sub

	''' <summary>
	''' 注册具体工厂
	''' </summary>
	''' <param name="uriScheme">URI方案</param>
	''' <param name="defaultPort">URI方案的默认端口</param>
	''' <param name="factory">具体工厂</param>
	''' <remarks></remarks>
	Friend Shared Sub RegisterFactory(ByVal uriScheme As String, ByVal defaultPort As UShort, ByVal factory As IConcretePlayListItemFactory)
		If factory Is Nothing Then
			Throw New ArgumentNullException("factory", "factory is null.")
		End If

		SyncLock _concreteFactories
			If _concreteFactories.ContainsKey(uriScheme) Then
				Throw New InvalidOperationException("Another factory for scheme ""{0}"" has been registered.")
			End If

			If Not UriParser.IsKnownScheme(uriScheme) Then
				UriParser.Register(factory.UriParser, uriScheme, defaultPort)
			End If
			_concreteFactories.Add(uriScheme, factory)
		End SyncLock
	End Sub

	''' <summary>
	''' 创建播放列表项集合
	''' </summary>
	''' <param name="uri">链接</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function Create(ByVal uri As String) As Generic.IEnumerable(Of Common.Interfaces.IPlayListItem)
		Return Create(New Uri(uri))
	End Function

	''' <summary>
	''' 验证URI是否合法
	''' </summary>
	''' <param name="uri">链接</param>
	''' <remarks></remarks>
	Private Shared Sub CheckUri(ByVal uri As Uri)
		If Not _concreteFactories.ContainsKey(uri.Scheme) Then
			Throw New ArgumentException("Unknown URI scheme.", "uri")
		End If
	End Sub

	''' <summary>
	''' 创建播放列表项集合
	''' </summary>
	''' <param name="uri">链接</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function Create(ByVal uri As Uri) As Generic.IEnumerable(Of Common.Interfaces.IPlayListItem)
		CheckUri(uri)

		Dim result As Generic.IEnumerable(Of IControllerPlayListItem) = _concreteFactories(uri.Scheme).Create(uri)

           If TypeOf result Is Generic.IEnumerable(Of Common.Interfaces.IPlayListItem) Then
               Return CType(result, Generic.IEnumerable(Of Common.Interfaces.IPlayListItem))
           Else
               Return result.Cast(Of Common.Interfaces.IPlayListItem)()
           End If
       End Function

       ''' <summary>
       ''' 获取URI的最佳播放列表项项索引
       ''' </summary>
       ''' <param name="uri">URI</param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Shared Function GetPreferredItemIndex(ByVal uri As String) As Integer
           Return GetPreferredItemIndex(New Uri(uri))
       End Function

       ''' <summary>
       ''' 获取URI的最佳播放列表项项索引
       ''' </summary>
       ''' <param name="uri">URI</param>
       ''' <returns></returns>
       ''' <remarks></remarks>
       Public Shared Function GetPreferredItemIndex(ByVal uri As Uri) As Integer
           CheckUri(uri)

           Return _concreteFactories(uri.Scheme).GetPreferredItemIndex(uri)
       End Function
   End Class
