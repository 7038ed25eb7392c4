' Declares an empty class that nests an empty CPUInformation class.
Option Explicit On

Imports System.Management
Imports SharedCode.Classes
Public Class ComputerInformation

    Public Class CPUInformation
    End Class

End Class
