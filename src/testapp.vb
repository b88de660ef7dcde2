Imports System.Text
Imports LimanSDK.NET
Imports LimanSDK.NET.liman

Public Module testapp
    ''' <summary>
    ''' License file path from the second command-line argument; testapp_run passes it to
    ''' lim_create_lic_fromfile.
    ''' </summary>
    Private szLicFile As String
    ''' <summary>
    ''' Product id from the first command-line argument; testapp_run compares it with lim_product_id
    ''' of the loaded license.
    ''' </summary>
    Private szProduct As String

    ''' <summary>
    ''' Gate for the first sort feature. It asks lim_has_feature, with second argument 0, for
    ''' LIMOPT_FEATURE_0. It returns 0 when granted and LIMERR_NOT_SUPPORTED when the call returns
    ''' 0. The seven sort functions below repeat this pattern for LIMOPT_FEATURE_1 through
    ''' LIMOPT_FEATURE_7 in order.
    ''' </summary>
    Function Quick_Sort(ByVal pLic As SWIGTYPE_p_LIMLIC, ByVal array() As Integer) As Integer
        ' Only a result of exactly 0 denies; any other value counts as allowed.
        If lim_has_feature(pLic, 0, LIMOPT_FEATURE_0) = 0 Then
            Console.WriteLine("Quick_Sort is not allowed with existing license")
            Return LIMERR_NOT_SUPPORTED
        Else
            Console.WriteLine("Quick_Sort is allowed with existing license")
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Same check as Quick_Sort, keyed on LIMOPT_FEATURE_1.
    ''' </summary>
    Function Merge_Sort(ByVal pLic As SWIGTYPE_p_LIMLIC, ByVal array() As Integer) As Integer
        If lim_has_feature(pLic, 0, LIMOPT_FEATURE_1) = 0 Then
            Console.WriteLine("Merge_Sort is not allowed with existing license")
            Return LIMERR_NOT_SUPPORTED
        Else
            Console.WriteLine("Merge_Sort is allowed with existing license")
            Return 0
        End If
    End Function


    Function Heap_Sort(ByVal pLic As SWIGTYPE_p_LIMLIC, ByVal array() As Integer) As Integer
        If lim_has_feature(pLic, 0, LIMOPT_FEATURE_2) = 0 Then
            Console.WriteLine("Heap_Sort is not allowed with existing license")
            Return LIMERR_NOT_SUPPORTED
        Else
            Console.WriteLine("Heap_Sort is allowed with existing license")
            Return 0
        End If
    End Function

    Function Insertion_Sort(ByVal pLic As SWIGTYPE_p_LIMLIC, ByVal array() As Integer) As Integer
        If lim_has_feature(pLic, 0, LIMOPT_FEATURE_3) = 0 Then
            Console.WriteLine("Insertion_Sort is not allowed with existing license")
            Return LIMERR_NOT_SUPPORTED
        Else
            Console.WriteLine("Insertion_Sort is allowed with existing license")
            Return 0
        End If
    End Function

    Function Intro_Sort(ByVal pLic As SWIGTYPE_p_LIMLIC, ByVal array() As Integer) As Integer
        If lim_has_feature(pLic, 0, LIMOPT_FEATURE_4) = 0 Then
            Console.WriteLine("Intro_Sort is not allowed with existing license")
            Return LIMERR_NOT_SUPPORTED
        Else
            Console.WriteLine("Intro_Sort is allowed with existing license")
            Return 0
        End If
    End Function

    Function Block_Sort(ByVal pLic As SWIGTYPE_p_LIMLIC, ByVal array() As Integer) As Integer
        If lim_has_feature(pLic, 0, LIMOPT_FEATURE_5) = 0 Then
            Console.WriteLine("Block_Sort is not allowed with existing license")
            Return LIMERR_NOT_SUPPORTED
        Else
            Console.WriteLine("Block_Sort is allowed with existing license")
            Return 0
        End If
    End Function

    Function Shell_Sort(ByVal pLic As SWIGTYPE_p_LIMLIC, ByVal array() As Integer) As Integer
        If lim_has_feature(pLic, 0, LIMOPT_FEATURE_6) = 0 Then
            Console.WriteLine("Shell_Sort is not allowed with existing license")
            Return LIMERR_NOT_SUPPORTED
        Else
            Console.WriteLine("Shell_Sort is allowed with existing license")
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Last of the eight sort gates, keyed on LIMOPT_FEATURE_7.
    ''' </summary>
    Function Bubble_Sort(ByVal pLic As SWIGTYPE_p_LIMLIC, ByVal array() As Integer) As Integer
        If lim_has_feature(pLic, 0, LIMOPT_FEATURE_7) = 0 Then
            Console.WriteLine("Bubble_Sort is not allowed with existing license")
            Return LIMERR_NOT_SUPPORTED
        Else
            Console.WriteLine("Bubble_Sort is allowed with existing license")
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Needs two features under second argument 1: LIMOPT_FEATURE_0 and LIMOPT_FEATURE_1.
    ''' </summary>
    Function app_function0(ByVal pLic As SWIGTYPE_p_LIMLIC) As Integer
        ' VB's Or evaluates both lim_has_feature calls, and a 0 from either one denies; for
        ' example, results 1 and 0 give LIMERR_NOT_SUPPORTED.
        If lim_has_feature(pLic, 1, LIMOPT_FEATURE_0) = 0 Or _
           lim_has_feature(pLic, 1, LIMOPT_FEATURE_1) = 0 Then
            Console.WriteLine("app_function0 is not allowed with existing license")
            Return LIMERR_NOT_SUPPORTED
        Else
            Console.WriteLine("app_function0 is allowed with existing license")
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Requires only LIMOPT_FEATURE_0 under second argument 1, so a license that passes
    ''' app_function0 or app_function2 also passes this one.
    ''' </summary>
    Function app_function1(ByVal pLic As SWIGTYPE_p_LIMLIC) As Integer
        If lim_has_feature(pLic, 1, LIMOPT_FEATURE_0) = 0 Then
            Console.WriteLine("app_function1 is not allowed with existing license")
            Return LIMERR_NOT_SUPPORTED
        Else
            Console.WriteLine("app_function1 is allowed with existing license")
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Same two-feature rule as app_function0, but it pairs LIMOPT_FEATURE_0 with LIMOPT_FEATURE_4.
    ''' </summary>
    Function app_function2(ByVal pLic As SWIGTYPE_p_LIMLIC) As Integer
        If lim_has_feature(pLic, 1, LIMOPT_FEATURE_0) = 0 Or _
           lim_has_feature(pLic, 1, LIMOPT_FEATURE_4) = 0 Then
            Console.WriteLine("app_function2 is not allowed with existing license")
            Return LIMERR_NOT_SUPPORTED
        Else
            Console.WriteLine("app_function2 is allowed with existing license")
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Entry point that takes the product id first and the license file path second; extra
    ''' arguments are ignored.
    ''' </summary>
    Sub Main(ByVal args() As String)
        ' With fewer than two arguments, only the usage line is printed and no lim_ call is made.
        If args.Length < 2 Then
            Console.WriteLine("Usage: testapp [product_id] [license_file]")
            Return
        End If

        ' The capacity of 1024 gives lim_get_verstr a buffer to write the version text into.
        Dim Version As StringBuilder = New StringBuilder("", 1024)
        lim_get_verstr(Version)
        Console.WriteLine()
        Console.WriteLine("Version: " + Version.ToString())
        ' Both fields must be set before testapp_run, which reads them instead of taking
        ' parameters.
        szProduct = args(0)
        szLicFile = args(1)
        testapp_run()
    End Sub

    ''' <summary>
    ''' Prints a message for the status in pnErr(0) and does nothing when that status equals LIM_OK.
    ''' The array form lets callers pass their nErr buffer as it is.
    ''' </summary>
    Sub onError(ByVal pEnv As SWIGTYPE_p_LIMENV, ByVal pnErr As Integer())
        ' The capacity of 255 is the buffer that lim_get_errmsg fills.
        Dim errstr As StringBuilder = New StringBuilder(255)
        If (pnErr(0) <> LIM_OK) Then
            ' Clearing the length first means the printed text is only what lim_get_errmsg writes.
            errstr.Length = 0
            lim_get_errmsg(pEnv, pnErr(0), errstr)
            Console.WriteLine("Error " & pnErr(0) & ": " & errstr.ToString())

        End If
    End Sub

    ''' <summary>
    ''' Runs the licensing sequence in a fixed order: create the environment, load the public key,
    ''' read the license file and verify it. It then checks product, platform, type, size and
    ''' features, and finally frees the license and the environment. Status codes travel in nErr(0),
    ''' and failures are reported through onError.
    ''' </summary>
    Sub testapp_run()
        'Create environment to perform liman operations

        Dim nErr(1) As Integer
        Dim nOpt(1) As Integer

        ' Starting from LIM_OK keeps onError silent unless a later step writes an error code.
        nErr(0) = LIM_OK

        Console.WriteLine("Application is using license file '{0}'", szLicFile)

        ' lim_create_env writes its status into nErr(0), which is checked right after. pEnv is
        ' then used by the key, license and error-message calls and by lim_delete_env at the end.
        Dim pEnv As SWIGTYPE_p_LIMENV = lim_create_env(2048, 256, nErr(0))
        If nErr(0) <> LIM_OK Then
            onError(pEnv, nErr)
        End If

        'Create public key structure. 
        Dim lpszPubKey As String = "F4FFF999C2D782A1B73BDDF48187A70B6C2418C20B02A8BD862A490DE798D7C20556976550C47C45D9650E312308CED84CAC22691B4AD0C77775524D98E81D46578C9228F2CCB3C8F78AFBDA68D598031DA7FEBC46DF4D8CA43F3A4DAF0BC65AB14D87BC113291BB6F786D35A713EFF2B4014DFD6CAFFE9BBEBEA328CEC71BE15230AC41845B52A332CC1248B63C26F38B6CEE6C28904EA845A85A61F7EBA29E71C1499DBD2B272A5A5334BD29D97AB91490C8A3D2BC4B35738DF8AB1840DEB8106422968995735379AD46DB9EBD4E421114FD272075696831BB87E2822159AD0633A8F4299B9EAE92F381784F409C46E08C5C5856AA17D831825C25C70A98E3"
        ' The key is loaded into pEnv before the license is created from file in that same
        ' environment and then verified.
        nErr(0) = lim_load_public_key(pEnv, lpszPubKey)
        If nErr(0) <> LIM_OK Then
            onError(pEnv, nErr)
        End If
        Console.WriteLine("Load public key.. ok.")


        If nErr(0) <> LIM_OK Then
            onError(pEnv, nErr)
        End If

        ' Reads the license from the command-line path; its status also lands in nErr(0).
        Dim pLic As SWIGTYPE_p_LIMLIC = lim_create_lic_fromfile(pEnv, szLicFile, nErr(0))
        If nErr(0) <> LIM_OK Then
            onError(pEnv, nErr)
        End If

        Console.WriteLine("Application License id: '{0}'", lim_lic_id(pLic))

        ' The verification result replaces nErr(0), so earlier status values are not carried past
        ' this point.
        nErr(0) = lim_is_verified(pLic)
        If nErr(0) <> LIM_OK Then
            onError(pEnv, nErr)
        End If

        ' An unverified license ends the run here. The license is freed before the environment it
        ' was created in, which is the same order used at the end of the method.
        If nErr(0) <> LIM_OK Then
            Console.WriteLine("Warning: License is not verified")
            onError(pEnv, nErr)
            lim_delete_lic(pLic)
            lim_delete_env(pEnv)
            Return
        Else
            Console.WriteLine("Application License is verified!")
        End If

        Dim ProdID As String = New String(szProduct)
        ' String.Equals is ordinal and case-sensitive, so an argument of "abc" against a license
        ' product id of "ABC" reports LIMERR_INVALID_PRODUCT_CODE; the run then continues.
        If ProdID.Equals(lim_product_id(pLic)) = False Then
            nErr(0) = LIMERR_INVALID_PRODUCT_CODE
            onError(pEnv, nErr)
        End If

        If lim_size_id(pLic) = LIMSIZE_DEMO Then
            Console.WriteLine("Application is using demo license.")
            onError(pEnv, nErr)
        End If

        ' Major and minor come from separate calls; for example, 2 and 5 print as "2.5.".
        Console.WriteLine("Application License version is {0}.{1}.", lim_major_version(pLic), lim_minor_version(pLic))

        ' Only LIMPLAT_WIN32X86 is accepted; any other platform id sets LIMERR_INVALID_PLATFORM,
        ' which is then reported.
        If lim_platform_id(pLic) <> LIMPLAT_WIN32X86 Then
            nErr(0) = LIMERR_INVALID_PLATFORM
            onError(pEnv, nErr)
        Else
            Console.WriteLine("Application License is valid for platform-id {0}.", lim_platform_id(pLic))
        End If

        Console.WriteLine("Application License type is {0}.", lim_type_id(pLic))

        If lim_type_id(pLic) = LIMTYPE_EDUCATIONAL Then
        End If

        Console.WriteLine("Application License size is {0}.", lim_size_id(pLic))

        If lim_size_id(pLic) = LIMSIZE_DEMO Then
        End If

        'Check if quick_sort feature is available.        

        If (1 = lim_has_feature(pLic, 0, LIMOPT_FEATURE_0)) Then
            ' Here only a result of exactly 1 prints availability, while the gate functions above
            ' treat any nonzero result as allowed.
            Console.WriteLine("Quick Sort Feature is available")
        End If

        If (1 = lim_has_feature(pLic, 0, LIMOPT_FEATURE_1)) Then
            Console.WriteLine("Merge Sort Feature is available")
        End If

        If (1 = lim_has_feature(pLic, 0, LIMOPT_FEATURE_2)) Then
            Console.WriteLine("Heap Sort Feature is available")
        End If

        If (1 = lim_has_feature(pLic, 0, LIMOPT_FEATURE_3)) Then
            Console.WriteLine("Insertion Sort Feature is available")
        End If

        If (1 = lim_has_feature(pLic, 0, LIMOPT_FEATURE_4)) Then
            Console.WriteLine("Intro Sort Feature is available")
        End If

        If (1 = lim_has_feature(pLic, 0, LIMOPT_FEATURE_5)) Then
            Console.WriteLine("Block Sort Feature is available")
        End If

        If (1 = lim_has_feature(pLic, 0, LIMOPT_FEATURE_6)) Then
            Console.WriteLine("Shell Sort Feature is available")
        End If

        If (1 = lim_has_feature(pLic, 0, LIMOPT_FEATURE_7)) Then
            Console.WriteLine("Bubble Sort Feature is available")
        End If

        ' Each app function is checked on its own, so a denial from one is reported and the next
        ' one still runs. onError turns LIMERR_NOT_SUPPORTED into text through lim_get_errmsg.
        nErr(0) = app_function0(pLic)
        If nErr(0) <> LIM_OK Then
            onError(pEnv, nErr)

        End If

        nErr(0) = app_function1(pLic)
        If nErr(0) <> LIM_OK Then
            onError(pEnv, nErr)

        End If

        nErr(0) = app_function2(pLic)
        If nErr(0) <> LIM_OK Then
            onError(pEnv, nErr)

        End If

        'Deallocate license 
        lim_delete_lic(pLic)

        'Deallocate environment.
        lim_delete_env(pEnv)
    End Sub
End Module
