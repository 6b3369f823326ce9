Imports System
Imports System.Runtime.InteropServices.Automation

Imports CT.Application.Common
Imports CT.Application.Common.Interfaces

Namespace Host

    ''' <summary>
    ''' Each storageName selects a separate storage, so the same key can exist in two storages.
    ''' </summary>
    Public Interface IPersistentStorageProvider
        Function GetStorage(ByVal storageName As String) As IPersistentStorage
    End Interface

    Public Interface IPersistentStorage
        ''' <summary>
        ''' This function will set the value with the specified key. It just ignore the exception if there is any and
        ''' return normally. 
        ''' </summary>
        Sub SetValue(ByVal key As String, ByVal value As String)

        ''' <summary>
        ''' Unlike GetValueNoThrow, this may throw. Use ContainsKey or GetValueNoThrow when the key
        ''' may be absent.
        ''' </summary>
        Function GetValue(ByVal key As String) As String

        Function GetValueNoThrow(ByVal key As String) As String

        Function ContainsKey(ByVal key As String) As Boolean

        Sub FlushToDisk()
    End Interface
End Namespace
