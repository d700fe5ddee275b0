' Stand-in for the maker's utility library (DallalinUtilsLibrary). The licence check always refuses
' and no key is ever made; the computer ids are read from this machine; Decrypt copies the template
' as it is and decodes nothing.
Imports System.IO

Namespace DallalinUtilsLibrary
    Public Class Dallalin_Class_Register
        ''' <summary>Registration is never granted here.</summary>
        Public Shared Function Sko_DoRegistration(pin As String, rid As String, certPath As String, productName As String, productId As String) As Boolean
            Return False
        End Function

        ''' <summary>The licence check: this stand-in always answers "not registered".</summary>
        Public Shared Function Sko_Check_is_Registered(certPath As String, productName As String, productId As String, owner As Object) As Boolean
            Return False
        End Function

        Public Shared Function cpuId() As String
            Return FirstValue("/proc/cpuinfo", "model name", "Serial", "cpu model")
        End Function

        Public Shared Function biosId() As String
            Return String.Join(" ", {ReadText("/sys/class/dmi/id/bios_vendor"), ReadText("/sys/class/dmi/id/bios_version")}.Where(Function(s) s <> "")).Trim()
        End Function

        Public Shared Function baseId() As String
            Return String.Join(" ", {ReadText("/sys/class/dmi/id/board_vendor"), ReadText("/sys/class/dmi/id/board_name")}.Where(Function(s) s <> "")).Trim()
        End Function

        Public Shared Function Sko_GetComputerID() As String
            Dim id = ReadText("/etc/machine-id")
            Return If(id <> "", id.ToUpperInvariant(), Environment.MachineName)
        End Function

        Private Shared Function ReadText(path As String) As String
            Try
                Return If(File.Exists(path), File.ReadAllText(path).Trim(), "")
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Shared Function FirstValue(path As String, ParamArray keys As String()) As String
            For Each line In ReadText(path).Split(ChrW(10))
                Dim parts = line.Split(":"c)
                If parts.Length > 1 AndAlso keys.Contains(parts(0).Trim()) Then Return parts(1).Trim()
            Next
            Return Environment.ProcessorCount & " x " & If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit")
        End Function
    End Class

    Public Class Dallalin_Class_EncryptDecrypt
        ''' <summary>Copies source to target; nothing is decoded.</summary>
        Public Shared Function Decrypt(source As String, target As String, key As String, flag As Boolean) As Boolean
            File.Copy(source, target, True)
            Return True
        End Function
    End Class

    ''' <summary>Only imported by the program; it has no members that are used.</summary>
    Public Module modFileLogReport
    End Module
End Namespace
