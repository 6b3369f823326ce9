' Part of the content server's stand-in (see Program.vb): IClientServices, served over .NET
' Remoting, answering what the folder's catalogue holds and keeping the error reports it is sent
' in the folder's errorReports.
Imports TalvoMex.I264Server.ClientInterfaces

Public Class ClientServices
    Inherits MarshalByRefObject
    Implements IClientServices

    Private ReadOnly _folder As String
    Private ReadOnly _catalogue As Catalogue
    Private ReadOnly _seeder As Seeder

    Public Sub New(ByVal folder As String, ByVal catalogue As Catalogue, ByVal seeder As Seeder)
        _folder = folder
        _catalogue = catalogue
        _seeder = seeder
    End Sub

    Public Function GetInitializationData(ByVal id As String, ByVal parameters As Dictionary(Of String, String), ByVal clientVersion As Version) As ClientInitializationData Implements IClientServices.GetInitializationData
        Console.WriteLine("GetInitializationData {0} from {1}", id, clientVersion)
        Return _seeder.Prepare(_catalogue.GetMovie(id))
    End Function

    Public Function GetUpdateData(ByVal clientVersion As Version) As UpdateData Implements IClientServices.GetUpdateData
        Console.WriteLine("GetUpdateData from {0}", clientVersion)
        Return _catalogue.GetUpdate()
    End Function

    Public Sub SubmitErrorReport(ByVal fileName As String, ByVal content As Byte()) Implements IClientServices.SubmitErrorReport
        Dim reports = Path.Combine(_folder, "errorReports")
        Directory.CreateDirectory(reports)
        File.WriteAllBytes(Path.Combine(reports, Path.GetFileName(fileName)), content)
        Console.WriteLine("Error report {0} kept", fileName)
    End Sub

    ' Lives as long as the server.
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class
