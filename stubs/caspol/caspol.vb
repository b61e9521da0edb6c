''' <summary>
''' Stand-in for the .NET Framework's caspol.exe, whose Mono copy does not work. It keeps the
''' machine policy in caspol.policy beside itself, one code group a line: label, name, membership
''' condition and permission set, separated by tabs.
''' </summary>
Public Class Caspol

    Private Shared _policyPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "caspol.policy")

    Private Sub New()
    End Sub

    Public Shared Function Main(ByVal args As String()) As Integer
        Dim groups As New ArrayList
        If IO.File.Exists(_policyPath) Then
            For Each line As String In IO.File.ReadAllLines(_policyPath)
                groups.Add(line.Split(ControlChars.Tab))
            Next
        Else
            groups.Add(New String() {"1.", "All_Code", "All code", "Nothing"})
        End If
        Dim changed As Boolean = False
        Try
            Dim i As Integer = 0
            Do While i < args.Length
                Select Case args(i)
                    ' -machine and -quiet are only skipped: this stub holds just one machine
                    ' policy and never prompts, unlike the real caspol, which asks for
                    ' confirmation before changing policy unless -quiet is given.
                    Case "-machine", "-quiet"
                        i += 1
                    Case "-listdescription"
                        ' The program splits this output on CrLf, as caspol writes it on Windows.
                        Console.Write("Full Trust Assemblies:" & vbCrLf)
                        For Each g As String() In groups
                            Console.Write(String.Format("{0} {1}: {2}: {3}", g) & vbCrLf)
                        Next
                        i += 1
                    Case "-addgroup"
                        ' Names already in use are not refused: keeping names single is the caller's check.
                        Dim parent As String = FindGroup(groups, args(i + 1))(0)
                        Dim count As Integer = 1
                        For Each g As String() In groups
                            If g(0).StartsWith(parent) AndAlso g(0).Length > parent.Length AndAlso _
                                g(0).IndexOf("."c, parent.Length) = g(0).Length - 1 Then count += 1
                        Next
                        i += 2
                        Dim membership As String = ReadMembership(args, i)
                        If args(i + 1) <> "-name" Then Throw New ApplicationException("Expected -name, not " & args(i + 1))
                        groups.Add(New String() {parent & count & ".", args(i + 2), membership, args(i)})
                        i += 3
                        changed = True
                    Case "-chggroup"
                        Dim g As String() = FindGroup(groups, args(i + 1))
                        i += 2
                        g(2) = ReadMembership(args, i)
                        g(3) = args(i)
                        i += 1
                        changed = True
                    Case Else
                        Throw New ApplicationException("Unknown option " & args(i))
                End Select
            Loop
        Catch ex As Exception
            Console.Write("ERROR: " & ex.Message & vbCrLf)
            Return 1
        End Try
        If changed Then
            Dim lines As New ArrayList
            For Each g As String() In groups
                lines.Add(String.Join(ControlChars.Tab, g))
            Next
            IO.File.WriteAllLines(_policyPath, CType(lines.ToArray(GetType(String)), String()))
        End If
        Console.Write("Success" & vbCrLf)
        Return 0
    End Function

    Private Shared Function FindGroup(ByVal groups As ArrayList, ByVal labelOrName As String) As String()
        For Each g As String() In groups
            If g(0) = labelOrName OrElse String.Compare(g(1), labelOrName, True) = 0 Then Return g
        Next
        Throw New ApplicationException("CodeGroup " & labelOrName & " was not found")
    End Function

    ''' <summary>
    ''' Reads "-zone ZONE" or "-strong -file ASSEMBLY -noname -noversion" at index i and moves i
    ''' past it.
    ''' </summary>
    Private Shared Function ReadMembership(ByVal args As String(), ByRef i As Integer) As String
        ' Only zone and strong-name conditions are read here; the real caspol also accepts others,
        ' such as -all, -url and -site, which this stub rejects as unknown.
        If args(i) = "-zone" Then
            i += 2
            Return "Zone - " & args(i - 1)
        ElseIf args(i) = "-strong" AndAlso args(i + 1) = "-file" AndAlso args(i + 3) = "-noname" AndAlso args(i + 4) = "-noversion" Then
            Dim key As Byte() = Reflection.AssemblyName.GetAssemblyName(args(i + 2)).GetPublicKey()
            If key Is Nothing OrElse key.Length = 0 Then Throw New ApplicationException(args(i + 2) & " has no strong name")
            i += 5
            Return "StrongName - " & BitConverter.ToString(key).Replace("-", "")
        End If
        Throw New ApplicationException("Unknown membership condition " & args(i))
    End Function

End Class
