' Adds to KeyLicenseProvider a modular-inverse helper for its BigNumber type, three interop
' structures and a delegate type. InverseModulo runs the extended Euclidean algorithm and switches
' to a 32-bit version when the modulus fits in one digit. It keeps coefficients reduced through a
' ModulusReducer. The structures use sequential layout with fixed-size string and array fields, so
' each marshals to a native block of fixed size.
Imports System.Runtime.InteropServices

Namespace Licensing
    Partial Friend Class KeyLicenseProvider
        Inherits System.ComponentModel.LicenseProvider

        Partial Friend Class BigNumber
            Partial Private NotInheritable Class BigNumberMath 'Calculates modulo inverse
                ''' <summary>
                ''' A private constructor stops instances being created; the class only holds shared
                ''' functions.
                ''' </summary>
                Private Sub New()
                End Sub

                ''' <summary>
                ''' Extended Euclid on 32-bit values that tracks only the coefficients of value and
                ''' returns 0 when no inverse exists. A value that is a multiple of modulus gives
                ''' remB = 0, so the loop is skipped and the result is 0. Example with value 3 and
                ''' modulus 7: coefA becomes (7\3)*1 = 2, remA becomes 1, and the result is 7 - 2 =
                ''' 5, since 3*5 = 15 ≡ 1 mod 7.
                ''' </summary>
                Public Shared Function InverseModuloWord(ByVal value As BigNumber, ByVal modulus As UInteger) As UInteger
                    Dim remA, remB, coefA, coefB As UInteger
                    remA = modulus
                    remB = value Mod modulus
                    coefA = 0
                    coefB = 1

                    While (remB <> 0)
                        ' Each pass does two half-steps. coefB is the coefficient of value in
                        ' remB, while coefA holds the negated coefficient in remA, which is why
                        ' the remA = 1 exit returns modulus - coefA.
                        If remB = 1 Then Return coefB
                        coefA += (remA \ remB) * coefB
                        remA = remA Mod remB
                        If remA = 0 Then Return 0
                        If remA = 1 Then Return modulus - coefA
                        coefB += (remB \ remA) * coefA
                        remB = remB Mod remA
                    End While
                    Return 0
                End Function

                Public Shared Function InverseModulo(ByVal value As BigNumber, ByVal modulus As BigNumber) As BigNumber
                    ' A modulus with DataLength 1 is held entirely in Data(0), so the 32-bit
                    ' routine handles it.
                    If modulus.DataLength = 1UI Then Return InverseModuloWord(value, modulus.Data(0))

                    ' Two-slot sliding windows: index 0 holds the value from the step before,
                    ' index 1 the latest. The coefficients start at 0 and 1, as extended Euclid
                    ' requires.
                    Dim coefficients As BigNumber() = {0, 1}
                    Dim quotients As BigNumber() = New BigNumber(1) {}
                    Dim remainders As BigNumber() = {0, 0}

                    Dim [step] As Integer = 0
                    Dim dividend = modulus, divisor = value
                    Dim reducer As ModulusReducer = New ModulusReducer(modulus)
                    While divisor <> 0UI
                        ' The coefficient update lags the division and uses the older quotient in
                        ' quotients(0). SubtractModulo keeps each new coefficient reduced by the
                        ' modulus.
                        If [step] > 1 Then
                            Dim nextCoefficient = reducer.SubtractModulo(coefficients(0), coefficients(1) * quotients(0))
                            coefficients(0) = coefficients(1) : coefficients(1) = nextCoefficient
                        End If
                        ' DivideWithRemainder returns the quotient in element 0 and the remainder
                        ' in element 1.
                        Dim division = DivideWithRemainder(dividend, divisor)
                        quotients(0) = quotients(1) : quotients(1) = division(0)
                        remainders(0) = remainders(1) : remainders(1) = division(1)
                        dividend = divisor : divisor = division(1) : [step] += 1
                    End While
                    ' When the loop ends, remainders(0) holds the remainder from the division
                    ' before the final zero one. After more than one pass that is the gcd of
                    ' modulus and value, and anything but 1 means no inverse, so it throws.
                    If remainders(0) <> 1UI Then Throw New ArithmeticException(Localization.Messages.GetString(19866))
                    ' One last coefficient step applies the final pending quotient and gives the
                    ' inverse.
                    Return reducer.SubtractModulo(coefficients(0), coefficients(1) * quotients(0))
                End Function
            End Class
        End Class

#Region "Private Structures"
        ''' <summary>
        ''' Sequential layout keeps the fields in declared order for marshalling. ExecutablePath and
        ''' ModuleName marshal as inline character buffers of 260 and 132 slots. IsActive marshals
        ''' as a 4-byte value by default.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Friend Structure ProcessRecord
            Dim Handle As IntPtr
            Dim Usage As Int32
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Dim ExecutablePath As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=132)> Dim ModuleName As String
            Dim ProcessId As UInt32
            ''' <summary>
            ''' ByValArray with SizeConst 8 marshals exactly 8 bytes inline, so the array should
            ''' hold 8 elements when the structure is marshalled.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Dim Signature As Byte()
            Dim ThreadCount As Int32
            Dim ParentProcessId As UInt32
            Dim PriorityBase As UInt32
            Dim BaseAddress As IntPtr
            Dim FirstRegion As FileRecord
            Dim SecondRegion As FileRecord
            Dim ThirdRegion As FileRecord
            Dim IsActive As Boolean
            Dim LastRegion As FileRecord
            Dim ExtraRegion As FileRecord
            Dim Left As Int32
            Dim Top As Int32
        End Structure

        ''' <summary>
        ''' ProcessRecord embeds this structure by value five times, so any change to its fields
        ''' moves every later ProcessRecord field.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Friend Structure FileRecord
            Dim Address As IntPtr
            Dim PrimaryName As NameBuffer
            Dim AliasName As NameBuffer
            Dim Count As Int32
        End Structure

        ''' <summary>
        ''' Wraps a single 16-slot inline string so that FileRecord can embed it by value twice.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Friend Structure NameBuffer
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=16)> Dim Name As String
        End Structure
#End Region


        ''' <summary>
        ''' Delegate type for status-change handlers that receive a sender and a
        ''' StatusChangedEventArgs.
        ''' </summary>
        <CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> Friend Delegate Sub StatusChangedHandler(ByVal sender As Object, ByVal e As StatusChangedEventArgs)

    End Class
End Namespace
