' Builds one application-wide MEF container when the type is first used, from every assembly
' packaged with the Silverlight deployment, and registers it with CompositionHost. Both the lookup
' helpers here and CompositionInitializer.SatisfyImports therefore resolve against the same
' catalog. Callers pull exports by type or contract name, push extra values or batches into the
' container, or ask for an object's imports to be filled. When Utils.IsDesignMode is true the
' container is never created, and the members that check it return without doing anything.
Imports System.ComponentModel.Composition.Hosting
Imports System.Reflection
Imports System.ComponentModel.Composition.Primitives
Imports System.ComponentModel.Composition

Public NotInheritable Class CompositionManager
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Set once by the shared constructor and stays Nothing when Utils.IsDesignMode is true.
  ''' </summary>
  Private Shared _Container As CompositionContainer
  Shared Sub New()
    If Utils.IsDesignMode Then
      Return
    End If
    _Container = New System.ComponentModel.Composition.Hosting.CompositionContainer(
                      New System.ComponentModel.Composition.Hosting.AggregateCatalog(GetAssemblyList().Select(Function(assembly) New System.ComponentModel.Composition.Hosting.AssemblyCatalog(assembly)).Cast(Of ComposablePartCatalog)()))

    ' Registers the container globally; the CompositionInitializer.SatisfyImports calls below rely
    ' on this having run.
    CompositionHost.Initialize(_Container)
  End Sub

  Private Shared Function GetAssemblyList() As List(Of System.Reflection.Assembly)
    Dim assemblyList As New List(Of System.Reflection.Assembly)

    ' Each part listed in the deployment manifest is loaded from the package by its relative
    ' Source, and a part whose resource stream is not found is skipped rather than failing.
    For Each assemblyPart As System.Windows.AssemblyPart In System.Windows.Deployment.Current.Parts
      Dim streamInfo As System.Windows.Resources.StreamResourceInfo = System.Windows.Application.GetResourceStream(New Uri(assemblyPart.Source, UriKind.Relative))
      If streamInfo IsNot Nothing Then
        Dim assembly As System.Reflection.Assembly = assemblyPart.Load(streamInfo.Stream)
        assemblyList.Add(assembly)
      End If
    Next

    Return assemblyList
  End Function

  ''' <summary>
  ''' Returns the default of T when nothing matches the contract, but MEF still throws when more
  ''' than one export matches.
  ''' </summary>
  Public Shared Function GetExportedValueOrDefault(Of T)(ByVal contractName As String) As T
    Return _Container.GetExportedValueOrDefault(Of T)(contractName)
  End Function
  Public Shared Function GetExportedValueOrDefault(Of T)() As T
    Return _Container.GetExportedValueOrDefault(Of T)()
  End Function
  Public Shared Function GetExportedValue(Of T)(ByVal contractName As String) As T
    Return _Container.GetExportedValue(Of T)(contractName)
  End Function

  Public Shared Function GetExportedValue(Of T)() As T
    Return _Container.GetExportedValue(Of T)()
  End Function


  Public Shared Sub SatisfyImports(ByVal part As ComposablePart)
    If Utils.IsDesignMode Then
      Return
    End If
    CompositionInitializer.SatisfyImports(part)
  End Sub
  Public Shared Sub SatisfyImports(ByVal attributedPart As Object)
    If attributedPart Is Nothing Then
      Throw New ArgumentNullException("attributedPart", "attributedPart is nothing.")
    End If

    If Utils.IsDesignMode Then
      Return
    End If
    CompositionInitializer.SatisfyImports(attributedPart)
  End Sub


  Public Shared Sub ComposeExportedValue(Of T)(ByVal exportedValue As T)
    If Utils.IsDesignMode Then
      Return
    End If
    AttributedModelServices.ComposeExportedValue(Of T)(_Container, exportedValue)
  End Sub
  Public Shared Sub ComposeExportedValue(Of T)(ByVal contractName As String, ByVal exportedValue As T)
    If Utils.IsDesignMode Then
      Return
    End If
    AttributedModelServices.ComposeExportedValue(Of T)(_Container, contractName, exportedValue)
  End Sub
  Public Shared Sub Compose(ByVal batch As CompositionBatch)
    ' The null check runs before the design-mode check, so a null batch throws even at design
    ' time.
    If batch Is Nothing Then
      Throw New ArgumentNullException("batch", "batch is nothing.")
    End If
    If Utils.IsDesignMode Then
      Return
    End If
    _Container.Compose(batch)
  End Sub
End Class
