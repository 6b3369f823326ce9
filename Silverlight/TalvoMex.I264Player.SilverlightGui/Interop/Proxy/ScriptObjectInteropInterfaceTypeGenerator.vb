' Builds companion interfaces at runtime whose signatures can cross the browser script bridge.
' Interface parameters become ScriptObject; JSON-marshalled, Long, ULong and exception parameters
' become String; exception return types become String. GetInteropInterfaceType validates the type,
' checks the cache, asks IsGenerationNeeded whether any signature needs conversion, and only then
' emits a type through GenerateInterfaceType. Emitted types go into the single dynamic module
' owned by the shared Instance, and interfaces that need no conversion map to Nothing.
Imports System.Reflection.Emit
Imports System.Windows.Browser
Imports TalvoMex.I264Player.Silverlight.InteropContracts, TalvoMex.I264Player.Silverlight.InteropContracts.Host
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Linq
Imports System.Reflection

Namespace Interop.Proxy
Public NotInheritable Class ScriptObjectInteropInterfaceTypeGenerator
    ''' <summary>
    ''' This is a run-only dynamic module created once in the constructor, and every generated type
    ''' lives in it.
    ''' </summary>
    Private _moduleBuilder As ModuleBuilder
    ''' <summary>
    ''' This maps a contract interface to its generated type, or to Nothing when no conversion is
    ''' needed.
    ''' </summary>
    Private _typeCache As New Dictionary(Of Type, Type)

    ''' <summary>
    ''' True when any method returns an exception type, or takes an interface, exception,
    ''' JSON-marshalled or 64-bit integer parameter. Other return types are not checked, and with no match the result
    ''' is False.
    ''' </summary>
    Private Function IsGenerationNeeded(type As Type) As Boolean
        ' GetMethods on an interface lists only that interface's own methods, so members of base
        ' interfaces are neither checked nor generated.
        For Each m In type.GetMethods
            If GetType(Exception).IsAssignableFrom(m.ReturnType) Then
                Return True
            End If
            For Each p In m.GetParameters
                ' The empty branches are matches that fall through to Return True, while Else
                ' moves on to the next parameter. For a method taking (String, Long), String
                ' continues and Long returns True.
                If p.ParameterType.IsInterface Then
                ElseIf GetType(Exception).IsAssignableFrom(p.ParameterType) Then
                ElseIf MarshalUtils.NeedJsonMarshalling(p.ParameterType) Then
                ElseIf p.ParameterType.Equals(GetType(Long)) OrElse p.ParameterType.Equals(GetType(ULong)) Then
                Else
                    Continue For
                End If

                Return True
            Next
        Next
    End Function
    ''' <summary>
    ''' Convert type for interface method argument types
    ''' </summary>
    ''' <param name="mi"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function ConvertInterfaceMethodArgumentTypes(mi As System.Reflection.MethodInfo) As System.Collections.Generic.IEnumerable(Of System.Type)
        ' The order of the Selects matters: the JSON test runs before the interface test, so an
        ' interface type that needs JSON marshalling becomes String, not ScriptObject. This method
        ' is shared so that other code can compute the same converted signature.
        Return mi.GetParameters _
            .Select(Function(pi As ParameterInfo) pi.ParameterType) _
            .Select(Function(t As Type) If(MarshalUtils.NeedJsonMarshalling(t), GetType(String), t)) _
            .Select(Function(t As Type) If(t.Equals(GetType(Long)) OrElse t.Equals(GetType(ULong)), GetType(String), t)) _
            .Select(Function(t As Type) If(t.IsInterface, GetType(ScriptObject), t)) _
            .Select(Function(t As Type) If(GetType(Exception).IsAssignableFrom(t), GetType(String), t))
    End Function

    Private Function GenerateInterfaceType(type As Type) As Type
        Debug.WriteLine("GenerateInterfaceType: {0}", type)

        ' A new Guid in N format gives each emitted type a unique name.
        Dim b = _moduleBuilder.DefineType(String.Format("{0}$ScriptObjectInteropInterfaceType_{1}", type.FullName, Guid.NewGuid.ToString("N")), TypeAttributes.Public Or TypeAttributes.Interface Or TypeAttributes.Abstract Or TypeAttributes.AutoClass)
        ' Every generated interface extends IScriptObjectInteropInterface.
        b.AddInterfaceImplementation(GetType(IScriptObjectInteropInterface))
        For Each m In type.GetMethods
            Debug.WriteLine("Generating method: {0}", m)
            Dim pt = ConvertInterfaceMethodArgumentTypes(m)
            ' Interface methods must be abstract virtual slots. The name is kept, parameter types
            ' are converted, and only exception return types change.
            b.DefineMethod(m.Name, MethodAttributes.Public Or MethodAttributes.Virtual Or MethodAttributes.HideBySig Or MethodAttributes.NewSlot Or MethodAttributes.Abstract, If(GetType(Exception).IsAssignableFrom(m.ReturnType), GetType(String), m.ReturnType), pt.ToArray)
        Next
        ' CreateType finalizes the builder, so no members can be added afterwards.
        Return b.CreateType
    End Function

    Public Function GetInteropInterfaceType(type As Type) As Type
        If type Is Nothing Then
            Throw New ArgumentNullException("type", "type is nothing.")
        End If
        If Not type.IsInterface Then
            Throw New ArgumentException("type must be a interface.", "type")
        End If

        Dim t As Type = Nothing

        If _typeCache.TryGetValue(type, t) Then
            Return t
        End If

        If IsGenerationNeeded(type) Then
            t = GenerateInterfaceType(type)
        End If

        ' Nothing results are cached too, so IsGenerationNeeded runs at most once per interface.
        _typeCache.Add(type, t)

        Return t
    End Function

    ''' <summary>
    ''' The private constructor together with _instance gives exactly one generator and one dynamic
    ''' assembly.
    ''' </summary>
    Private Sub New()
        Dim a = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("$ScriptObjectInterfaceGeneratorAssembly"), AssemblyBuilderAccess.Run)
        _moduleBuilder = a.DefineDynamicModule("$ScriptObjectInterfaceGeneratorModule")
    End Sub
    Private Shared ReadOnly _instance As New ScriptObjectInteropInterfaceTypeGenerator
    Public Shared ReadOnly Property Instance As ScriptObjectInteropInterfaceTypeGenerator
        Get
            Return _instance
        End Get
    End Property
End Class
End Namespace
