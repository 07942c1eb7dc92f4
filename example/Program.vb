''' <summary>
''' Reads pairs of arguments "text base", prints each value in every base, compares the
''' first two, then asks LicenseManager for MuPAL's licence.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim values As New List(Of MuPAL)
        For i As Integer = 0 To args.Length - 2 Step 2
            Dim value As New MuPAL(args(i), CType([Enum].Parse(GetType(MuPAL.Base), args(i + 1)), MuPAL.Base))
            values.Add(value)
            Console.WriteLine("{0} {1}: Dec {2:Dec}, Hex {2:Hex}, Bin {2:Bin}", args(i), args(i + 1), value)
        Next
        If values.Count >= 2 Then
            Console.WriteLine("CompareTo: {0}, Equals: {1}", values(0).CompareTo(values(1)), values(0).Equals(values(1)))
        End If
        Try
            LicenseManager.Validate(GetType(MuPAL))
            Console.WriteLine("Licence: granted")
        Catch ex As LicenseException
            Console.WriteLine("Licence refused: " & ex.Message)
        End Try
    End Sub

End Module
