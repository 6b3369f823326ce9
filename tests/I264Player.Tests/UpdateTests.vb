Imports System.Security.Cryptography
Imports ICSharpCode.SharpZipLib.Zip
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.MediaReceiver
Imports TalvoMex.I264Player.Update
Imports TalvoMex.I264Server.ClientInterfaces

''' <summary>
''' Each test gets its own temp root because xUnit builds a new instance per test; the update folder
''' lies in the shared profile, so tests remove it themselves.
''' </summary>
Public Class UpdateTests
    ' The private half of the key pair made for this project; its public half is 016's PublicKeyXml.
    Private Const SigningKeyXml As String = "<RSAKeyValue><Modulus>vXzrp9Kyc8Zimx3SplhEKDES+LjLo+r1LnQIU6cnL/Y2tCZULOfka7pwEzO8IPd9ddDUA4VRNzrSFQLeWFOVBhqdh0xufoL8Cvx7qlthQ7YqDG9P7WoyqAHZFAthYYgPkvxS6gYXTgz3DXb6YfkMeKO/QA+8WgZvhkunxYxTlkKJi+j0iCUx7Pa/MW4WX6o8ZuLC5O73wkrkrvd0N1tDzd2ViKyJRKVkle5k01pQOSBSgqMEBMxNBlJXVVsF+dcSBY1dXy6pRk4OGf3+iBHnL4NNk4H7xcLyMPMmP7oPRQd5cOaSVZ8ch75mc1dEv9JE6nxrwxNYjsutxubM/s5D2Q==</Modulus><Exponent>AQAB</Exponent><P>16Nuy9uYDe+DspajC6vjmHQH680IGFQw1t15+HbkwA4E6k7Fp0DdU7EHWWNkjxI4L/PW1wqUZib09T+u4xSQeHyD9x8iKKhU6PIKUI7IKu9wpYNqwSv6HwbhBlBaptqrcnK9YclVOW61pJtZMkXbs0tfkn2IHRlIPrSgM4CQpr0=</P><Q>4PR1dIWgDn+LHQccf4W839YL91DKJgVme44PcOsKKjaV1sHnvdyMUL4gAgZUzoSTZoQHY4FQ/SNs+o3nRdx+Ml3cfjN/QCsTb3+oQqWvh8E6BBzew0zsRumWzw1Y2HJxSheatLHdHICVb8mw4tj5NxYwY5VC1Lc1Th6Rb1/A4U0=</Q><DP>E4qQ+NJeliy1X5K9Fcqu5lrleN3stN+0SVRqwDRuCGV81orq6Hw9Ul9Bjj0umLSK+PV866Hezt8K5cqum496hCCsiNF+c/bFMxL0ElbOFu355FXjb7v/f55M+BiCDorUbJuvQ9RN79VzioY1cBPalAXplEnh8tkeregKeIBXG3U=</DP><DQ>P/mFxcOSx0zCdVjmY+XW1xl6gbU6KCH1CUJXZdeSJnsrlc3DaB1m0jefxrOiPrE5cjguGcBXFgaTIZZlpVqVkSFcaY+fqtIVTupRIdMY3lS3eR/0wjoIIAqiVvQGxleVnGqmFqlWpppy5T3IzlrCVUY8MLXsMa6AvFy5I6Fpqyk=</DQ><InverseQ>lICQ4Ro+Jm2DeT9IIXLk8I871HVw9fiFmt+Ahy3GveEAiL9rXsjlDXXT54HtU9ZL8QJgZz4r33BCxhoFNdcOJ1UsrSYlt2bXD2tw/XvF3SLL+ejALuhvRF7f/Pi78Y29l92gJQjXckTFPztuVOnyyIAWakgKnfaSHEB0DWHomfk=</InverseQ><D>AqJM6E1Oe7uDPWLBvdw2PlTITbrL4eBvPhEQ2JDXQ5xpkEGEJAepLjIuQqYSdGbcUJnxiIb+5QSlTPN4QcQPq0ENdYcDdjC97i0qTujsRjOvC/M0KjmysJEuAlBSLzfj94gYYvZotoYJnR9NRbVfjgHAs9REKwAx5q0AjQdxVgJapTm3g18CUHi75NKlTqOGHVxm0e69SQ5N9y/9aJAUAotyRqS+TOlQt3lG0TgSh10kLAYmQs766sjht4puBCQ9AuWh6CLChZZZ2xgJSuU225iJVuUvC1t5e5/7NNkggTK7I31RjWy7qfzYZCiAg/1hl8upqySmgPi3DowzJK9ZMQ==</D></RSAKeyValue>"

    Private Shared ReadOnly OldBytes As Byte() = Text.Encoding.ASCII.GetBytes("Installed library of the player, version 1.0.0.0 of it.")
    ''' <summary>
    ''' The first 40 bytes of OldBytes followed by "NEW!", 44 bytes in all; the .sha1 file and the
    ''' asserts compare against this.
    ''' </summary>
    Private Shared ReadOnly NewBytes As Byte() = OldBytes.Take(40).Concat(Text.Encoding.ASCII.GetBytes("NEW!")).ToArray()

    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _installation As String = Path.Combine(_root, "installation")
    ''' <summary>
    ''' Outside _root, so deleting _root does not clear it; the tests that can leave it behind
    ''' delete it separately.
    ''' </summary>
    Private ReadOnly _updateFolder As String = Path.Combine(ConfigurationManager.ProfileDirectory, "update")

    ' A VCDIFF delta (RFC 3284) from OldBytes to NewBytes: COPY 40 bytes of the source, ADD "NEW!".
    Private Shared Function Delta() As Byte()
        ' Both lengths go through CByte, so OldBytes and NewBytes must stay under 256 bytes or
        ' CByte throws an OverflowException.
        Dim header As Byte() = {&HD6, &HC3, &HC4, 0, 0, 1, CByte(OldBytes.Length), 0, 14, CByte(NewBytes.Length), 0, 4, 4, 1}
        Return header.Concat(Text.Encoding.ASCII.GetBytes("NEW!")).Concat(New Byte() {19, 40, 1, 4, 0}).ToArray()
    End Function

    ' Writes a .zipimmed package (a delta for Player.dll and a new file) into <profile>/update, signed with the key.
    Private Sub PlacePackage(key As RSACryptoServiceProvider)
        Dim content As String = Path.Combine(_root, "package")
        Directory.CreateDirectory(content)
        File.WriteAllBytes(Path.Combine(content, "Player.dll.vcdiff"), Delta())
        ' Holds the SHA-1 of the expected result, not of the delta, so the installer can check the
        ' patched file.
        File.WriteAllBytes(Path.Combine(content, "Player.dll.sha1"), SHA1.Create().ComputeHash(NewBytes))
        File.WriteAllText(Path.Combine(content, "readme.txt"), "new in 1.0.1")
        Directory.CreateDirectory(_updateFolder)
        Dim package As String = Path.Combine(_updateFolder, "1.0.1.zipimmed")
        Dim fz As New FastZip()
        ' Zips only the top level of the content folder (not recursive, no filter) into
        ' 1.0.1.zipimmed.
        fz.CreateZip(package, content, False, Nothing)
        Dim hash As Byte() = SHA1.Create().ComputeHash(File.ReadAllBytes(package))
        ' The signature covers the SHA-1 of the whole zip file and is written beside it as
        ' 1.0.1.zipimmed.sig.
        File.WriteAllBytes(package & ".sig", key.SignHash(hash, CryptoConfig.MapNameToOID("SHA1")))
    End Sub

    ' Runs the start of a copy of an installation (two folders below it), which installs the updates.
    Private Sub StartInstallation()
        ' Layout is installation/app/bin/UpdateInstallHost.exe with Player.dll two folders up, the
        ' place the host installs into.
        Dim programFolder As String = Path.Combine(_installation, "app", "bin")
        Directory.CreateDirectory(programFolder)
        File.WriteAllBytes(Path.Combine(_installation, "Player.dll"), OldBytes)
        Dim program As String = Path.Combine(programFolder, "UpdateInstallHost.exe")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UpdateInstallHost.exe"), program)
        ' ApplicationBase points at the test output so the copied exe still finds its referenced
        ' assemblies there; ExecuteAssembly runs Main to the end, and the domain is unloaded even
        ' if it throws.
        Dim domain As AppDomain = AppDomain.CreateDomain("installation", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        Try
            domain.ExecuteAssembly(program)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    <Fact>
    Public Sub SignedPackageIsInstalledWithItsDelta()
        Try
            Using key As New RSACryptoServiceProvider()
                key.FromXmlString(SigningKeyXml)
                PlacePackage(key)
            End Using
            StartInstallation()

            Assert.Equal(NewBytes, File.ReadAllBytes(Path.Combine(_installation, "Player.dll")))
            Assert.Equal("new in 1.0.1", File.ReadAllText(Path.Combine(_installation, "readme.txt")))
            ' No working files of the delta step may be left in the installation.
            Assert.Empty(Directory.GetFiles(_installation).Where(Function(f) {".vcdiff", ".sha1", ".new"}.Contains(Path.GetExtension(f))))
            ' The update folder is gone after a successful install, so only _root needs deleting
            ' here.
            Assert.False(Directory.Exists(_updateFolder))
        Finally
            Directory.Delete(_root, True)
        End Try
    End Sub

    <Fact>
    Public Sub PackageWithBadSignatureIsNotInstalled()
        Try
            ' A fresh random 1024-bit key, so the signature cannot match the installer's public
            ' key.
            Using otherKey As New RSACryptoServiceProvider(1024)
                PlacePackage(otherKey)
            End Using
            StartInstallation()

            Assert.Equal(OldBytes, File.ReadAllBytes(Path.Combine(_installation, "Player.dll")))
            ' readme.txt is absent, so nothing of the package was unpacked, not just the delta
            ' left unapplied.
            Assert.False(File.Exists(Path.Combine(_installation, "readme.txt")))
        Finally
            Directory.Delete(_root, True)
            If Directory.Exists(_updateFolder) Then Directory.Delete(_updateFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub DownloaderUnpacksReceivedPackageIntoProfile()
        Dim content As String = Path.Combine(_root, "download")
        Directory.CreateDirectory(content)
        ' Upper bound 200000 gives 200,001 bytes.
        Dim payload(200000) As Byte ' more than three of the receiver's blocks
        ' Seed 1 makes the payload the same on every run.
        Call New Random(1).NextBytes(payload)
        File.WriteAllBytes(Path.Combine(content, "1.0.1.zipimmed"), payload)
        Dim package As String = Path.Combine(_root, "1.0.1.zip")
        Call New FastZip().CreateZip(package, content, False, Nothing)
        Try
            Using downloader As New UpdateDownloader()
                ' The package path goes in as InitData for LocalFileMediaReceiver; the unpacked
                ' file is checked only after the downloader is disposed.
                downloader.Invoke(New UpdateData With {.Version = New Version(1, 0, 1), .ReceiverTypeName = GetType(LocalFileMediaReceiver).AssemblyQualifiedName, .InitData = package})
            End Using

            ' The received zip is unpacked into the profile's update folder, byte for byte the
            ' file that was zipped.
            Assert.Equal(payload, File.ReadAllBytes(Path.Combine(_updateFolder, "1.0.1.zipimmed")))
        Finally
            Directory.Delete(_root, True)
            If Directory.Exists(_updateFolder) Then Directory.Delete(_updateFolder, True)
        End Try
    End Sub
End Class
