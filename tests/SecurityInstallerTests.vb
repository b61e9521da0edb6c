''' <summary>
''' Every test uses the one machine policy of the caspol.exe stand-in in the runtime directory, and
''' starts from a fresh one.
''' </summary>
Public Class SecurityInstallerTests

    Private Shared _caspolPath As String = IO.Path.Combine(RuntimeEnvironment.GetRuntimeDirectory, "caspol.exe")
    Private Shared _policyPath As String = IO.Path.Combine(RuntimeEnvironment.GetRuntimeDirectory, "caspol.policy")
    Private Shared _programPath As String = GetType(CaspolInstaller).Assembly.Location

    Public Sub New()
        IO.File.Delete(_policyPath)
    End Sub

    Private Shared Function Run(ByVal file As String, ByVal args As String) As String
        Dim psi As New System.Diagnostics.ProcessStartInfo(file, args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Dim p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
        Dim output As String = p.StandardOutput.ReadToEnd
        p.WaitForExit()
        Return output
    End Function

    Private Shared Function Policy() As String
        Return Run(_caspolPath, "-machine -listdescription")
    End Function

    Private Shared Function Listing(ByVal ParamArray rows As String()) As String
        Return "Full Trust Assemblies:" & vbCrLf & "1. All_Code: All code: Nothing" & vbCrLf & _
            String.Join(vbCrLf, rows) & vbCrLf & "Success" & vbCrLf
    End Function

    Private Shared ReadOnly Property ProductsRow() As String
        Get
            Dim key As Byte() = Reflection.AssemblyName.GetAssemblyName(_programPath).GetPublicKey()
            Return "1.2. VALDEZO_Products: StrongName - " & BitConverter.ToString(key).Replace("-", "") & ": FullTrust"
        End Get
    End Property

    <Fact()> _
    Public Sub SetSecurityAddsBothGroupsToFreshPolicy()
        CaspolInstaller.SetSecurity()
        Assert.Equal(Listing("1.1. My_Computer_Zone: Zone - MyComputer: FullTrust", ProductsRow), Policy())
    End Sub

    <Fact()> _
    Public Sub InstallUtilAddsBothGroups()
        ' Mono's installutil reads an argument starting with "/" as an option, so the path is relative.
        Environment.CurrentDirectory = IO.Path.GetDirectoryName(_programPath)
        Run(IO.Path.Combine(RuntimeEnvironment.GetRuntimeDirectory, "installutil.exe"), """" & IO.Path.GetFileName(_programPath) & """")
        Assert.Equal(Listing("1.1. My_Computer_Zone: Zone - MyComputer: FullTrust", ProductsRow), Policy())
    End Sub

    <Fact()> _
    Public Sub ExistingGroupsAreChangedOrKeptNotAddedAgain()
        ' my_computer_zone, in other letter case, is the existing My_Computer_Zone and is changed;
        ' an existing VALDEZO_Products is kept with its own membership.
        Run(_caspolPath, "-machine -quiet -addgroup 1. -zone Internet Nothing -name my_computer_zone")
        Run(_caspolPath, "-machine -quiet -addgroup 1. -zone Internet FullTrust -name VALDEZO_Products")
        CaspolInstaller.SetSecurity()
        Assert.Equal(Listing("1.1. my_computer_zone: Zone - MyComputer: FullTrust", _
            "1.2. VALDEZO_Products: Zone - Internet: FullTrust"), Policy())
    End Sub

    <Fact()> _
    Public Sub GroupListingLongerThanThePipeIsRead()
        ' 100 groups with long names make a listing of about 100 KB, more than a pipe holds.
        Dim args As New Text.StringBuilder("-machine -quiet")
        For i As Integer = 1 To 100
            args.Append(" -addgroup 1. -zone Internet Nothing -name Group" & i & New String("x"c, 1000))
        Next
        Run(_caspolPath, args.ToString)
        CaspolInstaller.SetSecurity()
        Assert.EndsWith("1.101. My_Computer_Zone: Zone - MyComputer: FullTrust" & vbCrLf & _
            ProductsRow.Replace("1.2.", "1.102.") & vbCrLf & "Success" & vbCrLf, Policy())
    End Sub

    <Fact()> _
    Public Sub CaspolErrorIsThrown()
        ' A policy without the root group 1. makes caspol refuse -addgroup 1.
        IO.File.WriteAllText(_policyPath, "")
        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Sub() CaspolInstaller.SetSecurity())
        Assert.Contains("ERROR: CodeGroup 1. was not found", ex.Message)
    End Sub

End Class
