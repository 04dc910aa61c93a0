Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' Starts the built ADixCMD.exe under Mono as the README says.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Starts ADixCMD.exe from the test output folder under mono with the arguments -o:x -j:1. It
    ''' returns the exit code and hands back all standard output through output.
    ''' </summary>
    Private Function RunADixCMD(ByRef output As String) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ADixCMD.exe") & """ -o:x -j:1")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            ' Standard output is read to the end before WaitForExit, so the child cannot stall on
            ' a full pipe while the test waits for it.
            output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    <Fact>
    Public Sub StartRefusesWithoutValidLicence()
        ' The folder is created in advance, so the only thing that differs between the two runs is
        ' whether ADix3-1.lic exists.
        Dim licenceFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "WELVOLOR", "ADix3", "License")
        Dim licenceFile As String = Path.Combine(licenceFolder, "ADix3-1.lic")
        Dim output As String = ""
        Directory.CreateDirectory(licenceFolder)
        Try
            ' With no licence file, the program prints its banner and exits with 21.
            Assert.Equal(21, RunADixCMD(output))
            Assert.Contains("WELVOLOR ADix - Active Directory(R) Import/Export Tool", output)
            Assert.Contains("No valid license file available.", output)

            ' A file with a hash that cannot match moves the exit code from 21 to 22.
            File.WriteAllText(licenceFile, "ADix3 license" & vbCrLf & "Product: ADix" & vbCrLf & "Hash: tampered" & vbCrLf)
            Assert.Equal(22, RunADixCMD(output))
            Assert.Contains("Inavlid license data or eval period is over.", output)
        Finally
            ' Removing the file lets the next run start again with no licence.
            File.Delete(licenceFile)
        End Try
    End Sub

End Class
