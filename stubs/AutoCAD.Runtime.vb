' Stand-in for the AutoCAD .NET API (Autodesk.AutoCAD.Runtime): the exception that the drawing
' database throws, with the error states that the stand-in raises.

Namespace Autodesk.AutoCAD.Runtime

    Public Enum ErrorStatus
        OK = 0
        InvalidInput = 5
        KeyNotFound = 54
        DuplicateKey = 55
        NullObjectId = 61
        WasErased = 84
        NotOpenForWrite = 82
        WasOpenForWrite = 83
        NoDatabase = 90
        NotApplicable = 3
        InvalidExtents = 122
        NullExtents = 141
        FileNotFound = 111
        InvalidDwgVersion = 36
    End Enum

    Public Class Exception
        Inherits System.Exception

        Public ReadOnly Property ErrorStatus As ErrorStatus

        Public Sub New(status As ErrorStatus)
            Me.New(status, "e" & status.ToString())
        End Sub

        Public Sub New(status As ErrorStatus, message As String)
            MyBase.New(message)
            ErrorStatus = status
        End Sub
    End Class

End Namespace
