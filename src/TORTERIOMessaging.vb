Namespace Global.TORTERIO

    ''' <summary>
    ''' Takes the error reports of the TORTERIO libraries. Each report is written as one line to the
    ''' standard error stream: the type, the source, the message and, where an error is given, its
    ''' description.
    ''' </summary>
    Public Class TORTERIOMessaging

        Public Enum MsgTypes
            Exclamation
        End Enum

        ''' <summary>
        ''' ErrorObject is Err (an ErrObject), an Exception or Nothing. ShowMessage and Owner are
        ''' accepted for the callers and have no effect here.
        ''' </summary>
        Public Shared Sub MessageAdd(ByVal Message As String, _
                                     ByVal Source As String, _
                                     ByVal ErrorObject As Object, _
                                     Optional ByVal MsgType As MsgTypes = MsgTypes.Exclamation, _
                                     Optional ByVal ShowMessage As Boolean = False, _
                                     Optional ByVal Owner As Object = Nothing)
            Dim Description As String = ""
            If TypeOf ErrorObject Is ErrObject Then
                Description = CType(ErrorObject, ErrObject).Description
            ElseIf TypeOf ErrorObject Is Exception Then
                Description = CType(ErrorObject, Exception).Message
            End If
            Dim MsgLine As String = MsgType.ToString & ": " & Source & ": " & Message
            If Description.Length > 0 Then MsgLine = MsgLine & ": " & Description
            Console.Error.WriteLine(MsgLine)
        End Sub

    End Class

End Namespace
