' Configures machine-level .NET code access security policy by running the runtime's caspol.exe.
' The standalone entry point and the installer's Install both call SetSecurity. SetSecurity first
' makes the My_Computer_Zone group grant FullTrust, creating the group if caspol does not list it.
' It then adds a FullTrust group for assemblies signed with the same strong-name key as the
' running assembly, if no group of that name is listed. CaspolWrapper sends every command through
' Run and decides existence by parsing caspol's group listing, so each existence check starts
' caspol again.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Runtime.InteropServices
Public Class Main

    <STAThread()> _
    Friend Shared Sub Main()
        Try
            ' SetSecurity throws ApplicationException when caspol fails or times out; the catch
            ' shows the full exception text in a dialog instead of ending the program with an
            ' unhandled error.
            CaspolInstaller.SetSecurity()
            MessageBox.Show("The .NET security settings have been configured." & vbCrLf & vbCrLf & "(" & RuntimeEnvironment.GetRuntimeDirectory & ")", "Security Set", _
                MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show("An error occurred: " & vbCrLf & ex.ToString, "Error", _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub New()
    End Sub

End Class

    ''' <summary>
    ''' RunInstaller(True) lets installer tooling find this class and call Install during setup.
    ''' </summary>
    <RunInstaller(True)> _
    Public Class CaspolInstaller
        Inherits Installer

        Public Sub New()
            MyBase.New()

            'This call is required by the Component Designer.
            InitializeComponent()

        End Sub

        'Installer overrides dispose to clean up the component list.
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' components is only assigned by designer code, which is empty here, so this check
                ' keeps Dispose from failing on Nothing.
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Component Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Component Designer
        'It can be modified using the Component Designer.
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
        End Sub

        ''' <summary>
        ''' Order: the MyComputer zone comes first, then the strong-name group. Both existence
        ''' checks go through GetGroups, which runs caspol once per check. A listed My_Computer_Zone
        ''' is changed in place with -chggroup; otherwise it is added under the root group.
        ''' </summary>
        Public Shared Sub SetSecurity()
            If (Not CaspolWrapper.MyComputerGroupExists()) Then
                ' Just for Good Measure (Setup/Install/Uninstall .NET Apps more easily)
                CaspolWrapper.CreateMyComputerFullTrustGroup()
            Else
                CaspolWrapper.ChangeMyComputerToFullTrust()
            End If
            ' GroupExists compares names case-insensitively, and an existing group of this name is
            ' left as it is, whatever permission set it grants.
            If (Not CaspolWrapper.GroupExists("VALDEZO_Products")) Then
                CaspolWrapper.CreateStrongNameFullTrustGroup("VALDEZO_Products", Reflection.Assembly.GetExecutingAssembly.Location)
            End If
        End Sub

        Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
            ' The base install runs first, so an exception from SetSecurity propagates out of
            ' Install and fails the install.
            MyBase.Install(stateSaver)

            SetSecurity()
        End Sub

    End Class

    Friend Class CaspolWrapper

        Public Class Group

            ''' <summary>
            ''' Values are set once here and exposed only through read-only properties.
            ''' </summary>
            Friend Sub New(ByVal label As String, ByVal name As String, ByVal description As String)
                _label = label
                _name = name
                _description = description
            End Sub

            Private _label As String, _name As String, _description As String

            Public ReadOnly Property Description() As String
                Get
                    Return _description
                End Get
            End Property

            Public ReadOnly Property Label() As String
                Get
                    Return _label
                End Get
            End Property

            Public ReadOnly Property Name() As String
                Get
                    Return _name
                End Get
            End Property

        End Class

        Private Sub New()
        End Sub

        ''' <summary>
        ''' caspol.exe is taken from the runtime directory, with or without a trailing separator, so
        ''' the policy being changed is always that of the runtime running this code.
        ''' </summary>
        Private Shared _caspolPath As String = IO.Path.Combine(RuntimeEnvironment.GetRuntimeDirectory, "caspol.exe")

        ''' <summary>
        ''' Runs caspol with the given arguments and returns its standard output; standard error is
        ''' not redirected, so it is not part of the returned text or the failure message.
        ''' </summary>
        Private Shared Function Run(ByVal args As String) As String
            Dim psi As System.Diagnostics.ProcessStartInfo
            psi = CreateStartInfo(args)
            psi.RedirectStandardOutput = True
            Using p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
                ' The output is read while caspol runs, so a long listing cannot fill the pipe and
                ' stall it. Waits at most 10000 ms, or 10 seconds, then stops caspol. Caspol output is
                ' returned only if it exits within that time and reports success.
                Dim output As System.Threading.Tasks.Task(Of String) = p.StandardOutput.ReadToEndAsync
                If p.WaitForExit(10000) Then
                    If p.ExitCode <> 0 Then Throw New ApplicationException(".Net Code Access permission utility failed: " & output.Result)
                    Return output.Result
                Else
                    ' caspol is killed before throwing, so a hung policy command does not keep
                    ' running after the caller sees the timeout.
                    p.Kill()
                    Throw New ApplicationException(".Net Code Access permission utility timed out.")
                End If
            End Using
        End Function

        Private Shared Function CreateStartInfo(ByVal args As String) As System.Diagnostics.ProcessStartInfo
            Dim psi As New System.Diagnostics.ProcessStartInfo(_caspolPath, args)
            psi.WindowStyle = ProcessWindowStyle.Hidden
            psi.ErrorDialog = False
            ' UseShellExecute must be False for RedirectStandardOutput in Run to work;
            ' CreateNoWindow keeps the console window from appearing.
            psi.UseShellExecute = False
            psi.CreateNoWindow = True

            Return psi
        End Function

        ''' <summary>
        ''' Parses the listing. Text after the marker is split on CrLf, and each trimmed row
        ''' starting with "1" is read as a group: label up to the first space, name up to the first
        ''' colon, description after it. Example: "1.1. My_Computer_Zone: Full trust" gives label
        ''' "1.1.", name "My_Computer_Zone", description "Full trust". Rows without a space or colon
        ''' are skipped.
        ''' </summary>
        Public Shared Function GetGroups() As CaspolWrapper.Group()
            Dim results As String = Run("-machine -listdescription")
            Dim l As New ArrayList
            Dim leadin As String = "Full Trust Assemblies:"
            Dim i As Integer = results.IndexOf(leadin)
            If i <> -1 Then
                Dim rows() As String = StringSplit(results.Substring(i + leadin.Length).Trim, ControlChars.CrLf)
                Dim row As String, label As String, name As String, colon As Integer
                For Each row In rows
                    row = row.Trim
                    If row.StartsWith("1") Then
                        i = row.IndexOf(" "c)
                        If i <> -1 Then
                            label = row.Substring(0, i).Trim
                            colon = row.IndexOf(":"c)
                            If colon <> -1 Then
                                name = row.Substring(i + 1, colon - i - 1).Trim
                                l.Add(New CaspolWrapper.Group(label, name, row.Substring(colon + 1).Trim))
                            End If
                        End If
                    End If
                Next
            End If
            ' Returns an empty array, not Nothing, when the marker is missing or no row matches,
            ' so GroupExists then reports False.
            Return CType(l.ToArray(GetType(CaspolWrapper.Group)), CaspolWrapper.Group())
        End Function

        Public Shared Function MyComputerGroupExists() As Boolean
            Return (GroupExists("My_Computer_Zone"))
        End Function

        Public Shared Function GroupExists(ByVal groupName As String) As Boolean
            Dim groups As Group() = GetGroups()
            For Each g As CaspolWrapper.Group In groups
                ' Only Name is compared; label and description play no part.
                If String.Compare(g.Name, groupName, True) = 0 Then Return True
            Next
            Return False
        End Function

        Public Shared Sub CreateMyComputerFullTrustGroup()
            ' -addgroup 1. adds the group directly under the root group labelled 1., and -quiet
            ' stops caspol from prompting for confirmation, which would otherwise wait until Run's
            ' timeout.
            Run("-machine -quiet -addgroup 1. -zone ""MyComputer"" ""FullTrust"" -name ""My_Computer_Zone""")
        End Sub

        Public Shared Sub ChangeMyComputerToFullTrust()
            Run("-machine -quiet -chggroup ""My_Computer_Zone"" -zone ""MyComputer"" ""FullTrust""")
        End Sub


        Public Shared Sub CreateStrongNameFullTrustGroup(ByVal groupName As String, ByVal assemblyFile As String)
            ' -strong -file takes the public key from the given assembly file; -noname -noversion
            ' make the group match any assembly signed with that key, whatever its name or
            ' version. Both values are quoted, so paths with spaces pass as one argument.
            Run(String.Format("-machine -quiet -addgroup 1. -strong -file ""{0}"" -noname -noversion ""FullTrust"" -name ""{1}""", assemblyFile, groupName))
        End Sub

        ''' <summary>
        ''' Splits on a whole separator string. Example: "a" CrLf CrLf "b" gives "a", "", "b". A
        ''' trailing separator adds no empty final element, because ptr then equals value.Length,
        ''' and an empty value gives an empty array.
        ''' </summary>
        Private Shared Function StringSplit(ByVal value As String, ByVal splitString As String) As String()
            Dim result As New ArrayList
            Dim ptr As Integer = 0
            Dim pos As Integer = value.IndexOf(splitString, ptr)
            Do While pos <> -1
                result.Add(value.Substring(ptr, pos - ptr))
                ptr = pos + splitString.Length
                pos = value.IndexOf(splitString, ptr)
            Loop
            If ptr < value.Length Then result.Add(value.Substring(ptr))
            Return CType(result.ToArray(GetType(String)), String())
        End Function

    End Class
