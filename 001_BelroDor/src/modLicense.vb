Option Explicit On 
Imports Microsoft.Win32 

Module modLicense


#Region "Determine Install License"
    ''' <summary>
    ''' Four six-character groups joined by three dashes give 4 x 6 + 3 = 27.
    ''' </summary>
    Private Const LICCODELEN As Integer = 27        ' Length of a license code, both REQ and LIC

    ' License Type that we are currently running with, all from here out use this.
    Private Enum enmLicenseType
        enmLicInvalid = -3
        enmLicError = -2
        enmLicNotInitialized = -1 ' To start with.
        enmLicNoneDemo = 0
        enmLicLegacy = 1          ' Way back when complete functionality, no upgrades.
        enmLicStandard = 2
        enmLicPro = 3
        enmLicStandardToPro = 4
        enmLicGarnoTorBelroDor = 99
    End Enum

    ' Holds the license type BelroDor runs with
    Private prvtLicenseType As enmLicenseType = enmLicenseType.enmLicNotInitialized

    ' Determines if the license is valid for any base service functionality - Login/Setup
    Public Function CheckLicense() As Boolean
        ' Look to see if we have a license, and return it.
        prvtLicenseType = GetLicense()

        ' Only Legacy, Pro, StandardToPro and enmLicGarnoTorBelroDor let the service run. Standard,
        ' demo and every failure state return False.
        Select Case prvtLicenseType
            Case enmLicenseType.enmLicError
                Return False
            Case enmLicenseType.enmLicInvalid
                Return False
            Case enmLicenseType.enmLicLegacy
                Return True
            Case enmLicenseType.enmLicNoneDemo
                Return False
            Case enmLicenseType.enmLicNotInitialized
                Return False
            Case enmLicenseType.enmLicPro
                Return True
            Case enmLicenseType.enmLicGarnoTorBelroDor
                Return True
            Case enmLicenseType.enmLicStandard
                Return False
            Case enmLicenseType.enmLicStandardToPro
                Return True
            Case Else
                Return False
        End Select
    End Function

    ' Look to see if we have a license, and return a description of it.
    Private Function GetLicense() As enmLicenseType
        Try
            Dim strReqCode As String = Nothing
            Dim strLicKey As String = Nothing
            Dim blnKeyExists As Boolean = False
            Dim obj As RegistryKey

            ' Start a read on the registry to see if we can get the license valid.
            obj = Registry.LocalMachine.OpenSubKey("SOFTWARE\FenriZa\BelroDor\Reg", False)
            If Not (obj Is Nothing) Then
                blnKeyExists = True
                strReqCode = obj.GetValue("REQCode")
                strLicKey = obj.GetValue("LIC")
            End If

            ' Check that we have some sort of install before proceeding.
            If strReqCode = Nothing Or strLicKey = Nothing Then
                Return enmLicenseType.enmLicNoneDemo
            End If

            ' Actual Licensing, see what level we have of licensing if the key is valid.
            If IsLicenseValid(strReqCode, strLicKey) = True Then
                ' Check the length of the license code, and also the fifth (5th) character.
                If Len(strReqCode) = LICCODELEN And Len(strLicKey) = LICCODELEN Then
                    ' TestKeyTelos already rejects any key whose fifth request character is
                    ' outside F, I, J, K and H. Case Else is only reached if the two letter lists
                    ' drift apart.
                    Select Case Mid(strReqCode, 5, 1)
                        Case "F"
                            Return enmLicenseType.enmLicLegacy
                        Case "I"
                            Return enmLicenseType.enmLicStandard
                        Case "J"
                            Return enmLicenseType.enmLicPro
                        Case "K" ' Allows you to upgrade to a pro license from a standard license.
                            Return enmLicenseType.enmLicStandardToPro
                        Case "H"
                            Return enmLicenseType.enmLicGarnoTorBelroDor
                        Case Else
                            Return enmLicenseType.enmLicInvalid
                    End Select
                Else
                    Return enmLicenseType.enmLicInvalid
                End If
            Else
                ' Not a valid key.
                Return enmLicenseType.enmLicInvalid
            End If

        Catch SysEx As Exception
            ' Any failure, such as an unreadable registry key, ends here and makes CheckLicense
            ' return False.
            Return enmLicenseType.enmLicError
        End Try

    End Function
#End Region


#Region "Functions that are used primarily in the registering of customers"
    ' Determines if a license is valid
    Private Function IsLicenseValid(ByVal strReqCode As String, _
        ByVal strLicKey As String) As Boolean

        Try
            ' Check the format, and derivitive of the license key vs. the req key.
            If Len(strReqCode) = LICCODELEN And Len(strLicKey) = LICCODELEN Then
                ' Ok to check key through old routine
                If TestKeyTelos(strLicKey, strReqCode) = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch SysErr As Exception
            ' Any error means the license is not valid.
            Return False
        End Try
    End Function
    ' Determines if a license is valid
    Private Function TestKeyTelos(ByVal theKey As String, ByVal strReq As String) As Boolean

        ' Declare the variables.
        Const KEY_LENGTH As Integer = 27
        Dim ti() As String, bitok As Boolean, i As Integer, cc As Integer
        Dim key(3) As String, ckey(3) As String, keyval(3) As Integer
        Dim strResult As Integer


        Try
            ' Initialize variables.
            bitok = True

            ' First check the length of the code
            If Len(theKey) <> KEY_LENGTH Then
                bitok = False
            Else

                ' Deconstruct the key
                key(2) = Mid(theKey, 1, 6)
                key(1) = Mid(theKey, 8, 6)
                key(3) = Mid(theKey, 15, 6)
                key(0) = Mid(theKey, 22, 6)

                ' Build the checksum portion of the array
                keyval(0) = Asc(Mid(key(0), 1, 1))
                keyval(1) = Asc(Mid(key(1), 1, 1))
                keyval(2) = Asc(Mid(key(2), 1, 1))
                keyval(3) = Asc(Mid(key(3), 1, 1))


                ' Build the checksum array
                For i = 1 To 4
                    For cc = 2 To 6
                        ' Each character is mirrored in the alphabet, so "A" (65) gives 90 - 65 =
                        ' 25, then Chr(65 + 25) = "Z". Only characters 2 to 6 are used, giving
                        ' five characters per group.
                        strResult = 90 - Asc(Mid(key(i - 1), cc, 1))
                        ckey(i - 1) = ckey(i - 1) & Chr(65 + strResult)
                    Next cc
                Next i

                ' Check all four sets of numbers against all four sets for valid key
                ti = Split(strReq, "-")
                ' The request must split into exactly four groups, each six characters long.
                If UBound(ti) = 3 Then
                    For i = 0 To 3
                        If Len(ti(i)) = 6 Then
                            ' Only the first five characters of each request group are compared,
                            ' so the sixth is never checked.
                            If Left(ti(i), 5) <> ckey(i) Then
                                bitok = False
                            End If
                        Else
                            bitok = False
                        End If
                    Next i
                Else
                    bitok = False
                End If

                ' Determine the result of the test, invalid if not a commercial product.
                If Mid(ckey(0), 5, 1) <> "F" And Mid(ckey(0), 5, 1) <> _
                            "I" And Mid(ckey(0), 5, 1) <> "J" And Mid(ckey(0), 5, 1) <> "K" And Mid(ckey(0), 5, 1) <> "H" Then
                    bitok = False
                End If
            End If

            ' Return the variable, which holds the results of the check funtion, y/n
            TestKeyTelos = bitok

        Catch SysErr As Exception
            ' Any error means the key is not valid.
            TestKeyTelos = False
        End Try
    End Function

#End Region

End Module
