''' <summary>
''' Checks a registration ID against a company name by reading fields out of the ID's letters and
''' recomputing the key those fields should produce. Digits become letters through mDays and months
''' 1 to 12 through mMonths; GetDateSettings reverses this to recover two date digits, a month, a
''' three-digit licence count and a purchase number preceded by its digit count. GenRegistrationKey
''' re-encodes those values with GetDateAndLicenceKey, mixes in the upper-cased company name and
''' turns the resulting sum back into letters. The two IsRegistrationValid methods compare that key
''' with the tail of the ID after the encoded fields, and GetLicense decodes only the licence count.
''' </summary>
Public Class KeyValidation
    Private mDays(9) As String
    Private mMonths(12) As String


    Public Sub New()
        mDays(0) = "O"
        mDays(1) = "S"
        mDays(2) = "R"
        mDays(3) = "A"
        mDays(4) = "Z"
        mDays(5) = "X"
        mDays(6) = "Q"
        mDays(7) = "M"
        mDays(8) = "D"
        mDays(9) = "J"

        mMonths(1) = "N"
        mMonths(2) = "W"
        mMonths(3) = "J"
        mMonths(4) = "K"
        mMonths(5) = "A"
        mMonths(6) = "I"
        mMonths(7) = "F"
        mMonths(8) = "T"
        mMonths(9) = "C"
        mMonths(10) = "B"
        mMonths(11) = "Q"
        mMonths(12) = "X"
    End Sub

    Public Function IsRegistrationValid(ByVal pCompanyName As String, ByVal pRegId As String) As Boolean
        Dim lRegKey As String
        Dim lValid As Boolean
        Dim lNum As Integer
        Dim lBuyNo As Long
        Dim lDate As String = ""
        Dim lRegId As String
        Dim lMonth As String = ""
        Dim lSuppNo As String

        Try

            lRegId = Replace(pRegId, "-", "")

            Call GetDateSettings(lRegId, lDate, lMonth, lNum, lBuyNo)

            If IsNumeric(lDate) And IsNumeric(lMonth) And IsNumeric(lNum) And IsNumeric(lBuyNo) Then
                lSuppNo = Trim(Str(lBuyNo))
                lRegKey = GenRegistrationKey(pCompanyName, lDate & lMonth, lNum, lBuyNo)
                If lRegKey <> "" Then
                    lValid = lRegKey.ToUpperInvariant = Mid(lRegId, 8 + Len(lSuppNo)).ToUpperInvariant
                End If
            End If
        Catch ex As Exception
            lValid = False
        End Try
        Return lvalid
    End Function

    Public Function IsOMRegistrationValid(ByVal pCompanyName As String, ByVal pRegId As String) As Boolean
        Dim lRegKey As String
        Dim lValid As Boolean
        Dim lNum As Integer
        Dim lBuyNo As Long
        Dim lDate As String = ""
        Dim lRegId As String
        Dim lMonth As String = ""
        Dim lSuppNo As String

        Try

            lRegId = Replace(pRegId, "-", "")

            Call GetDateSettings(Mid(lRegId, 3), lDate, lMonth, lNum, lBuyNo)

            If IsNumeric(lDate) And IsNumeric(lMonth) And IsNumeric(lNum) And IsNumeric(lBuyNo) Then
                lSuppNo = Trim(Str(lBuyNo))
                lRegKey = GenRegistrationKey(pCompanyName, lDate & lMonth, lNum, lBuyNo)
                If lRegKey <> "" Then
                    lValid = lRegKey.ToUpperInvariant = Mid(lRegId, 10 + Len(lSuppNo)).ToUpperInvariant
                End If
            End If
        Catch ex As Exception
            lValid = False
        End Try
        Return lvalid
    End Function

    Private Sub GetDateSettings(ByVal pDateKey As String, ByRef pdate As String, ByRef pMonth As String, ByRef pLicences As Integer, ByRef pPurchaseid As Long)
        Dim lCtr As Integer
        Dim lCharCtr As Integer
        Dim lStrLen As Long
        Dim lBuyNo As String = ""

        Try
            '   Resolve Entry Date from pDateKey
            For lCharCtr = 1 To 2
                For lCtr = 0 To 9
                    If mDays(lCtr) = Mid(pDateKey, lCharCtr, 1).ToUpperInvariant Then
                        pdate = pdate & lCtr
                        Exit For
                    End If
                Next
            Next

            '   Resolve Entry Month from pDateKey
            For lCtr = 1 To 12
                If mMonths(lCtr) = Mid(pDateKey, 3, 1).ToUpperInvariant Then
                    pMonth = lCtr
                    Exit For
                End If
            Next

            ' Resolve the number of Licences form pDateKey
            For lCharCtr = 4 To 6
                For lCtr = 0 To 9
                    If mDays(lCtr) = Mid(pDateKey, lCharCtr, 1).ToUpperInvariant Then
                        lBuyNo = lBuyNo & lCtr
                        Exit For
                    End If
                Next
            Next

            pLicences = Val(lBuyNo)
            lBuyNo = ""

            For lCtr = 0 To 9
                If mDays(lCtr) = Mid(pDateKey, 7, 1).ToUpperInvariant Then
                    lBuyNo = lCtr
                    Exit For
                End If
            Next

            lStrLen = Val(lBuyNo)

            If lStrLen = 0 Then Exit Sub

            lBuyNo = ""
            For lCharCtr = 8 To 7 + lStrLen
                For lCtr = 0 To 9
                    If mDays(lCtr) = Mid(pDateKey, lCharCtr, 1).ToUpperInvariant Then
                        lBuyNo = lBuyNo & lCtr
                        Exit For
                    End If
                Next
            Next

            pPurchaseid = CLng(lBuyNo)
        Catch ex As Exception
            Throw New Exception("*** Error in GetDateSettings: " & ex.Message)
        End Try

    End Sub

    Private Function GenRegistrationKey(ByVal pCompanyName As String, ByVal pDate As String, ByVal pLicences As Integer, ByVal pPurchaseid As Long) As String
        Dim lCharCtr As Integer
        Dim lAccumHexNo As String = ""
        Dim lHexNo As String
        Dim lAccumDay As Long
        Dim lCtr As Integer

        Try
            ' To encode the date into an 8 char string
            lAccumHexNo = GetDateAndLicenceKey(pDate, pLicences, pPurchaseid)

            'Calc Registration Key For pCompanyName
            lAccumHexNo = (pCompanyName & lAccumHexNo).ToUpperInvariant

            For lCtr = 1 To Len(lAccumHexNo)
                lAccumDay = lAccumDay + Val(lCtr & Asc(Mid(lAccumHexNo, lCtr, 1)))
            Next
            lAccumHexNo = ""

            lAccumDay = lAccumDay * (pLicences + 7)
            lHexNo = Trim(Str(lAccumDay))

            For lCharCtr = 1 To Len(lHexNo)
                lAccumHexNo = lAccumHexNo & mDays(CInt(Mid(lHexNo, lCharCtr, 1)))
            Next
        Catch ex As Exception
            Throw New Exception("*** Error in GenRegistrationKey: " & ex.Message)
        End Try

        Return lAccumHexNo
    End Function

    Private Function GetDateAndLicenceKey(ByVal pDate As String, ByVal pLicences As Integer, ByVal pPurchaseid As Long) As String
        Dim lCharCtr As Integer
        Dim lAccumHexNo As String
        Dim lHexNo As String

        lAccumHexNo = mDays(CInt(Mid(pDate, 1, 1)))
        lAccumHexNo = lAccumHexNo & mDays(CInt(Mid(pDate, 2, 1)))
        lAccumHexNo = lAccumHexNo & mMonths(CInt(Mid(pDate, 3, 2)))

        'Code Licences
        lAccumHexNo = lAccumHexNo & mDays(CInt(Mid(Format(pLicences, "00#"), 1, 1)))
        lAccumHexNo = lAccumHexNo & mDays(CInt(Mid(Format(pLicences, "00#"), 2, 1)))
        lAccumHexNo = lAccumHexNo & mDays(CInt(Mid(Format(pLicences, "00#"), 3, 1)))

        'Code PurchaseID
        If pPurchaseid <> 0 Then
            lHexNo = Trim(CStr(pPurchaseid))
            lAccumHexNo = lAccumHexNo & mdays(Len(lHexNo))

            For lCharCtr = 1 To Len(lHexNo)
                lAccumHexNo = lAccumHexNo & mDays(CInt(Mid(lHexNo, lCharCtr, 1)))
            Next
        End If

        Return lAccumHexNo
    End Function

    Public Function GetLicense(ByVal pDateKey As String) As Integer
        Dim lNum As Integer
        Dim lCtr As Integer
        Dim lCharCtr As Integer
        Dim lBuyNo As String = ""

        Try
            ' Resolve the number of Licences form pDateKey
            For lCharCtr = 4 To 6
                For lCtr = 0 To 9
                    If mDays(lCtr) = Mid(pDateKey, lCharCtr, 1).ToUpperInvariant Then
                        lBuyNo = lBuyNo & lCtr
                        Exit For
                    End If
                Next
            Next
            lNum = Val(lBuyNo)

        Catch taskException As Exception
            Throw New Exception("*** Error in GetLicense: " & taskException.Message)
        End Try

        Return lNum
    End Function

End Class
