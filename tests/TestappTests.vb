' One class: the tests capture Console, so they must not run side by side.
Public Class TestappTests
    ''' <summary>
    ''' Swaps Console.Out for a StringWriter and puts the saved writer back in Finally, so a test
    ''' that throws inside action does not leave later tests writing into its StringWriter.
    ''' </summary>
    Private Shared Function Capture(ByVal action As Action) As String
        Dim out As New StringWriter()
        Dim saved As TextWriter = Console.Out
        Console.SetOut(out)
        Try
            action()
        Finally
            Console.SetOut(saved)
        End Try
        Return out.ToString()
    End Function

    ''' <summary>
    ''' Passes args straight to testapp.Main and returns everything Main printed.
    ''' </summary>
    Private Shared Function Run(ByVal ParamArray args() As String) As String
        Return Capture(Sub() testapp.Main(args))
    End Function

    ' Every feature bit set, so only the signature can deny a gate.
    Private Shared Function WrongSignedLicense() As String
        ' The signature is 512 hex digits, which parse to 256 bytes, so the file parses fully and
        ' only the signature check can fail; features0=ff and features1=ff parse as hex, giving
        ' 255, which sets bits 0 to 7.
        Dim path As String = System.IO.Path.GetTempFileName()
        File.WriteAllText(path, "id=TEST-42" & vbLf & "product=PRODUCT1" & vbLf & "major=2" & vbLf & "minor=1" & vbLf &
                          "platform=1" & vbLf & "type=1" & vbLf & "size=2" & vbLf & "features0=ff" & vbLf & "features1=ff" & vbLf &
                          "signature=" & New String("7"c, 512) & vbLf)
        Return path
    End Function

    <Fact>
    Public Sub MainWithoutTwoArgumentsPrintsUsage()
        Assert.Equal("Usage: testapp [product_id] [license_file]", Run("PRODUCT1").Trim())
    End Sub

    <Fact>
    Public Sub MainStopsAtAnUnverifiedLicense()
        ' EndsWith pins the warning and the error as the last two lines, so Main must print
        ' nothing after a failed verification.
        Dim text As String = Run("PRODUCT1", WrongSignedLicense())
        Assert.Contains("Version: LimanSDK.NET stand-in", text)
        Assert.Contains("Application License id: 'TEST-42'", text)
        Assert.EndsWith("Warning: License is not verified" & Environment.NewLine &
                        "Error " & LIMERR_NOT_VERIFIED & ": License signature is not verified" & Environment.NewLine, text)
        Assert.DoesNotContain("is verified!", text)
    End Sub

    <Fact>
    Public Sub MainReportsAMissingLicenseFile()
        ' Reading fails here, yet Main is still expected to go on and print the verification
        ' warning.
        Dim text As String = Run("PRODUCT1", "no-such-file.lic")
        Assert.Contains("Error " & LIMERR_FILE_NOT_READ & ": License file can't be read", text)
        Assert.Contains("Warning: License is not verified", text)
    End Sub

    <Fact>
    Public Sub GatesRefuseAnUnverifiedLicense()
        Dim err As Integer
        ' No public key is loaded into this env, so the stub leaves the license unverified
        ' whatever its signature holds.
        Dim env = lim_create_env(2048, 256, err)
        Dim lic = lim_create_lic_fromfile(env, WrongSignedLicense(), err)
        Dim results As New List(Of Integer)
        ' Both gates run inside one Capture, so the expected text also fixes the order in which
        ' their messages are printed.
        Dim text As String = Capture(Sub()
                                         results.Add(testapp.Quick_Sort(lic, {3, 1, 2}))
                                         results.Add(testapp.app_function0(lic))
                                     End Sub)
        Assert.Equal({LIMERR_NOT_SUPPORTED, LIMERR_NOT_SUPPORTED}, results)
        Assert.Equal("Quick_Sort is not allowed with existing license" & Environment.NewLine &
                     "app_function0 is not allowed with existing license" & Environment.NewLine, text)
    End Sub
End Class
