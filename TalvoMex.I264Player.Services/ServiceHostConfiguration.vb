' Holds settings read by ServiceHost.Main: ProcessPriority goes to
' Utils.TrySetProcessPriorityByString, and AutoStartInvocations lists the methods invoked at
' startup. Both are kept in the base Item store under their JSON keys.
Imports TalvoMex.I264Player.Common.Configuration
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Public Class ServiceHostConfiguration
    Inherits PlayerComponentConfigurationBase

    Private Const propName_AutoStart = "autoStart"
    Private Const propName_ProcessPriority = "processPriority"

    <DefaultValue("Normal")> _
    <JsonProperty(PropertyName:=propName_ProcessPriority)> _
    Public Property ProcessPriority() As String
        Get
            Return CType(Item(propName_ProcessPriority), String)
        End Get
        Set(ByVal value As String)
            Item(propName_ProcessPriority) = value
        End Set
    End Property

    ''' <summary>
    ''' Reuse makes Json.NET fill the collection the getter already returns instead of assigning a
    ''' new one.
    ''' </summary>
    <JsonProperty(PropertyName:=propName_AutoStart, ObjectCreationHandling:=ObjectCreationHandling.Reuse)> _
    Public Property AutoStartInvocations() As IEnumerable(Of AutoStartElement)
        Get
            Return Item(propName_AutoStart)
        End Get
        Set(ByVal value As IEnumerable(Of AutoStartElement))
            Item(propName_AutoStart) = value
        End Set
    End Property

    'let's remove dupes just in case
    <OnSerializing()> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Sub OnSerializing(context As StreamingContext)
        If Not Me.AutoStartInvocations Is Nothing Then
            ' Before writing, entries are collapsed by Name, keeping the first of each in order;
            ' ToList swaps in a new list, and a null list is left alone.
            Me.AutoStartInvocations = Me.AutoStartInvocations.Distinct().ToList()
        End If
    End Sub


End Class
