' Stand-in for the licence library LimanSDK.NET, which no registry serves; written from the calls in
' src/testapp.vb. It reads a license file of name=value lines and checks its signature line, RSA
' PKCS#1 v1.5 with SHA-256 over the lines before it, against the environment's public key.
Namespace LimanSDK.NET

    Public Class SWIGTYPE_p_LIMENV
        Friend PublicKey As RSA
    End Class

    Public Class SWIGTYPE_p_LIMLIC
        Friend Id As String = ""
        Friend Product As String = ""
        Friend Numbers As New Dictionary(Of String, Integer)
        Friend Verified As Boolean
    End Class

    Public Class liman
        Public Const LIM_OK As Integer = 0
        Public Const LIMERR_NOT_SUPPORTED As Integer = -1
        Public Const LIMERR_INVALID_PRODUCT_CODE As Integer = -2
        Public Const LIMERR_INVALID_PLATFORM As Integer = -3
        Public Const LIMERR_FILE_NOT_READ As Integer = -4
        Public Const LIMERR_INVALID_DATA As Integer = -5
        Public Const LIMERR_NOT_VERIFIED As Integer = -6

        Public Const LIMSIZE_DEMO As Integer = 1
        Public Const LIMPLAT_WIN32X86 As Integer = 1
        Public Const LIMTYPE_EDUCATIONAL As Integer = 1

        Public Const LIMOPT_FEATURE_0 As Integer = 1
        Public Const LIMOPT_FEATURE_1 As Integer = 2
        Public Const LIMOPT_FEATURE_2 As Integer = 4
        Public Const LIMOPT_FEATURE_3 As Integer = 8
        Public Const LIMOPT_FEATURE_4 As Integer = 16
        Public Const LIMOPT_FEATURE_5 As Integer = 32
        Public Const LIMOPT_FEATURE_6 As Integer = 64
        Public Const LIMOPT_FEATURE_7 As Integer = 128

        Public Shared Sub lim_get_verstr(ByVal sb As StringBuilder)
            sb.Append("LimanSDK.NET stand-in 1.0")
        End Sub

        Public Shared Function lim_create_env(ByVal size1 As Integer, ByVal size2 As Integer, ByRef err As Integer) As SWIGTYPE_p_LIMENV
            err = LIM_OK
            Return New SWIGTYPE_p_LIMENV()
        End Function

        Public Shared Sub lim_delete_env(ByVal env As SWIGTYPE_p_LIMENV)
            env.PublicKey?.Dispose()
            env.PublicKey = Nothing
        End Sub

        ' The key is an RSA modulus in hex; the exponent is 65537.
        Public Shared Function lim_load_public_key(ByVal env As SWIGTYPE_p_LIMENV, ByVal hex As String) As Integer
            Try
                Dim key As RSA = RSA.Create()
                key.ImportParameters(New RSAParameters With {.Modulus = Convert.FromHexString(hex), .Exponent = New Byte() {1, 0, 1}})
                env.PublicKey = key
                Return LIM_OK
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException
                Return LIMERR_INVALID_DATA
            End Try
        End Function

        ' A file that can't be read or parsed sets err and gives an empty, unverified license.
        Public Shared Function lim_create_lic_fromfile(ByVal env As SWIGTYPE_p_LIMENV, ByVal path As String, ByRef err As Integer) As SWIGTYPE_p_LIMLIC
            Dim lines As String()
            Try
                lines = File.ReadAllLines(path)
            Catch ex As Exception
                err = LIMERR_FILE_NOT_READ
                Return New SWIGTYPE_p_LIMLIC()
            End Try
            Dim lic As SWIGTYPE_p_LIMLIC = Parse(env, lines)
            err = If(lic Is Nothing, LIMERR_INVALID_DATA, LIM_OK)
            Return If(lic, New SWIGTYPE_p_LIMLIC())
        End Function

        Private Shared Function Parse(ByVal env As SWIGTYPE_p_LIMENV, ByVal lines As String()) As SWIGTYPE_p_LIMLIC
            Dim lic As New SWIGTYPE_p_LIMLIC()
            Dim signed As New StringBuilder()
            For Each line As String In lines
                Dim pos As Integer = line.IndexOf("="c)
                If pos < 1 Then Return Nothing
                Dim name As String = line.Substring(0, pos).Trim()
                Dim value As String = line.Substring(pos + 1).Trim()
                Select Case name
                    Case "id"
                        lic.Id = value
                    Case "product"
                        lic.Product = value
                    Case "signature"
                        Dim signature As Byte()
                        Try
                            signature = Convert.FromHexString(value)
                        Catch ex As FormatException
                            Return Nothing
                        End Try
                        lic.Verified = env.PublicKey IsNot Nothing AndAlso env.PublicKey.VerifyData(
                            Encoding.UTF8.GetBytes(signed.ToString()), signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                        Return lic
                    Case Else
                        Dim style As NumberStyles = If(name.StartsWith("features"), NumberStyles.HexNumber, NumberStyles.Integer)
                        Dim number As Integer
                        If Not Integer.TryParse(value, style, CultureInfo.InvariantCulture, number) Then Return Nothing
                        lic.Numbers(name) = number
                End Select
                signed.Append(line).Append(vbLf)
            Next
            Return lic
        End Function

        Public Shared Function lim_is_verified(ByVal lic As SWIGTYPE_p_LIMLIC) As Integer
            Return If(lic.Verified, LIM_OK, LIMERR_NOT_VERIFIED)
        End Function

        Public Shared Function lim_lic_id(ByVal lic As SWIGTYPE_p_LIMLIC) As String
            Return lic.Id
        End Function

        Public Shared Function lim_product_id(ByVal lic As SWIGTYPE_p_LIMLIC) As String
            Return lic.Product
        End Function

        Public Shared Function lim_major_version(ByVal lic As SWIGTYPE_p_LIMLIC) As Integer
            Return lic.Numbers.GetValueOrDefault("major")
        End Function

        Public Shared Function lim_minor_version(ByVal lic As SWIGTYPE_p_LIMLIC) As Integer
            Return lic.Numbers.GetValueOrDefault("minor")
        End Function

        Public Shared Function lim_platform_id(ByVal lic As SWIGTYPE_p_LIMLIC) As Integer
            Return lic.Numbers.GetValueOrDefault("platform")
        End Function

        Public Shared Function lim_type_id(ByVal lic As SWIGTYPE_p_LIMLIC) As Integer
            Return lic.Numbers.GetValueOrDefault("type")
        End Function

        Public Shared Function lim_size_id(ByVal lic As SWIGTYPE_p_LIMLIC) As Integer
            Return lic.Numbers.GetValueOrDefault("size")
        End Function

        ' set picks the mask (features0, features1); feature is one bit of it.
        Public Shared Function lim_has_feature(ByVal lic As SWIGTYPE_p_LIMLIC, ByVal [set] As Integer, ByVal feature As Integer) As Integer
            Return If(lic.Verified AndAlso (lic.Numbers.GetValueOrDefault("features" & [set]) And feature) <> 0, 1, 0)
        End Function

        Public Shared Sub lim_get_errmsg(ByVal env As SWIGTYPE_p_LIMENV, ByVal code As Integer, ByVal sb As StringBuilder)
            Select Case code
                Case LIM_OK : sb.Append("No error")
                Case LIMERR_NOT_SUPPORTED : sb.Append("Feature is not supported by the license")
                Case LIMERR_INVALID_PRODUCT_CODE : sb.Append("License is for another product")
                Case LIMERR_INVALID_PLATFORM : sb.Append("License is for another platform")
                Case LIMERR_FILE_NOT_READ : sb.Append("License file can't be read")
                Case LIMERR_INVALID_DATA : sb.Append("Malformed key or license data")
                Case LIMERR_NOT_VERIFIED : sb.Append("License signature is not verified")
                Case Else : sb.Append("Unknown error")
            End Select
        End Sub

        Public Shared Sub lim_delete_lic(ByVal lic As SWIGTYPE_p_LIMLIC)
            lic.Numbers.Clear()
            lic.Verified = False
        End Sub
    End Class
End Namespace
