' Stand-in for the maker's helper library TORTERIO.TORTERIOTools (not available here): the messaging
' of the drawing functions, and the licence check, which always refuses.

Namespace TORTERIO.TORTERIOTools

    Public Class TORTERIOMessaging

        Public Enum MsgTypes
            Standard = 0
            Warning = 1
            [Stop] = 2
        End Enum

        ''' <summary>Every message of this run, as written to standard output.</summary>
        Public Shared ReadOnly Property Messages As New List(Of String)

        ''' <summary>
        ''' Reports a message: its type, its text and the exception's message, written to standard
        ''' output and kept in Messages; shown in a message box too when ShowMsgBox is set.
        ''' </summary>
        Public Shared Sub MessageAdd2(Msg As String, Optional ex As Exception = Nothing, Optional MsgType As MsgTypes = MsgTypes.Standard, Optional ShowMsgBox As Boolean = False, Optional Owner As Object = Nothing)
            Dim text As String = MsgType.ToString() & ": " & Msg
            If ex IsNot Nothing Then text &= " (" & ex.Message & ")"
            Messages.Add(text)
            Console.WriteLine(text)
            If ShowMsgBox Then MsgBox(text)
        End Sub

    End Class

    ''' <summary>
    ''' Stand-in for the licence server: it is not here, so no module is ever activated.
    ''' </summary>
    Public Class TORTERIOLicence

        Public Shared Function IsModuleActivated(RegAppName As String, RegAppID As String, ModuleAssembly As System.Reflection.Assembly, LimitedToCompanies As String) As Boolean
            Return False
        End Function

    End Class

End Namespace
