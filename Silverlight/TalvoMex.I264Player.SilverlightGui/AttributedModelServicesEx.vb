Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Primitives
Imports System.ComponentModel.Composition.ReflectionModel

Public Module AttributedModelServicesEx

    ''' <summary>
    ''' Adds an exported value with metadata to the batch, exported under the contract name of <typeparamref name="T"/>.
    ''' </summary>
    ''' <typeparam name="T">The type of the value to export.</typeparam>
    ''' <param name="batch">The composition batch.</param>
    ''' <param name="exportedValue">The value to export.</param>
    ''' <param name="metaData">A list of metadata for the export.</param>
    ''' <returns>The composable part added to the batch.</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AddExportedValueWithMetadata(Of T)(ByVal batch As System.ComponentModel.Composition.Hosting.CompositionBatch,
        ByVal exportedValue As T, ByVal metaData As IDictionary(Of String, Object)) As System.ComponentModel.Composition.Primitives.ComposablePart
        ' The contract name is derived from T in the same way the attributed model names an export
        ' of T.
        Dim contractName As String = AttributedModelServices.GetContractName(GetType(T))
        Return AddExportedValueWithMetadata(Of T)(batch, contractName, exportedValue, metaData)
    End Function

    ''' <summary>
    ''' Adds an exported value with metadata to the batch.
    ''' </summary>
    ''' <typeparam name="T">The type of the value to export.</typeparam>
    ''' <param name="batch">The composition batch.</param>
    ''' <param name="contractName">The name under which to export the value
    ''' (could be different from the type of the exported value).</param>
    ''' <param name="exportedValue">The value to export.</param>
    ''' <param name="customMetaData">A list of metadata for the export.</param>
    ''' <returns>The composable part added to the batch.</returns>
    ''' <remarks>Same as <see cref="System.ComponentModel.Composition.Hosting.CompositionBatch.AddExport"/>, but adds metadata</remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AddExportedValueWithMetadata(Of T)(ByVal batch As System.ComponentModel.Composition.Hosting.CompositionBatch,
        ByVal contractName As String, ByVal exportedValue As T,
        ByVal customMetaData As IDictionary(Of String, Object)) As System.ComponentModel.Composition.Primitives.ComposablePart
        If batch Is Nothing Then
            Throw New ArgumentNullException("batch", "batch is nothing.")
        End If

        ' An empty dictionary is accepted, but a null one is rejected.
        If customMetaData Is Nothing Then
            Throw New ArgumentNullException("customMetaData", "customMetaData is nothing.")
        End If

        ' Setting ExportTypeIdentity to T's identity lets type-based imports of T match this
        ' export. Without it they would not find the export.
        Dim typeIdentity As String = AttributedModelServices.GetTypeIdentity(GetType(T))
        Dim metaData As IDictionary(Of String, Object) = New Dictionary(Of String, Object)
        metaData.Add(CompositionConstants.ExportTypeIdentityMetadataName, typeIdentity)

        For Each Item As KeyValuePair(Of String, Object) In customMetaData
            ' Dictionary.Add throws ArgumentException on a duplicate key, including a custom entry
            ' that reuses the type identity key.
            metaData.Add(Item.Key, Item.Value)
        Next

        ' The factory returns the same captured value every time, so every import gets this one
        ' instance.
        Return batch.AddExport(New Export(contractName, metaData, Function() exportedValue))
    End Function

End Module
