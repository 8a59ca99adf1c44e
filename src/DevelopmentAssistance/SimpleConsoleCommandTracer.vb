' Writes command text and command responses to the console, each gated by one bit of a flag
' setting. TraceOption stores the whole mask, while TraceCommand and TraceResponse read and set a
' single bit each without touching the other. Command and CommandResponse test their bit on every
' call, so a change to the options takes effect on the next call.
Namespace DevelopmentAssistance
    Public Class SimpleConsoleCommandTracer
        Implements ICommandTracer

#Region " PUBLIC ENUMS "

        Public Enum JTTraceOptions_Enum
            Nothing_TraceOption = 0
            CommandOnly_TraceOption = 1
            ResponseOnly_TraceOption = 2
            ''' <summary>
            ''' Combines the two single bits, so its value is 1 Or 2 = 3 and both bit tests succeed.
            ''' </summary>
            CommandAndResponse_TraceOption = CommandOnly_TraceOption Or ResponseOnly_TraceOption
        End Enum

#End Region

#Region " CLASS GLOBALS VARS "

        Private m_traceOption As JTTraceOptions_Enum

#End Region

#Region " CONSTRUCTOR "

        Public Sub New(Optional ByVal traceOption_ As JTTraceOptions_Enum = JTTraceOptions_Enum.CommandAndResponse_TraceOption)
            Me.TraceOption = traceOption_
        End Sub

        Public Sub New(ByVal traceCommand_ As Boolean, ByVal traceResponse_ As Boolean)
            ' Starts from no bits so the two Booleans alone decide the mask; for example (True,
            ' False) sets only bit 1, giving a mask of 1.
            Me.TraceOption = JTTraceOptions_Enum.Nothing_TraceOption
            Me.TraceResponse = traceResponse_
            Me.TraceCommand = traceCommand_
        End Sub

#End Region

#Region " CLASS LEVEL PROPERTIES "

        Public Property TraceOption As SimpleConsoleCommandTracer.JTTraceOptions_Enum
            Get
                Return m_traceOption
            End Get
            Set(value As SimpleConsoleCommandTracer.JTTraceOptions_Enum)
                m_traceOption = value
            End Set
        End Property

#End Region

#Region " CLASS LEVEL METHODS "

        ''' <summary>
        ''' Prints a header line with the description, then the command, then a blank line; it
        ''' prints nothing while the command bit is clear.
        ''' </summary>
        Public Sub Command(commandDescription_ As String, command_ As String) Implements ICommandTracer.Command
            If TraceCommand = True Then
                Console.WriteLine(commandDescription_ & " - Command:")
                Console.WriteLine(command_)
                Console.WriteLine()
            End If
        End Sub

        ''' <summary>
        ''' Same layout as Command, but gated by the response bit.
        ''' </summary>
        Public Sub CommandResponse(commandDescription_ As String, response_ As String) Implements ICommandTracer.CommandResponse
            If TraceResponse = True Then
                Console.WriteLine(commandDescription_ & " - Command Response:")
                Console.WriteLine(response_)
                Console.WriteLine()
            End If
        End Sub

#End Region

#Region " CLASS LEVEL CONVENIENCE PROPERTIES "

        Public Property TraceCommand As Boolean
            Get
                ' Masks out every bit except bit 1; with TraceOption = 3, 3 And 1 = 1, so the
                ' result is True.
                Return (TraceOption And JTTraceOptions_Enum.CommandOnly_TraceOption) = JTTraceOptions_Enum.CommandOnly_TraceOption
            End Get
            Set(value As Boolean)
                ' Does nothing when the bit already matches. Or sets the bit, and And Not clears
                ' it while leaving the response bit alone; for example 3 And Not 1 = 2.
                If value <> TraceCommand Then
                    If value Then
                        TraceOption = TraceOption Or JTTraceOptions_Enum.CommandOnly_TraceOption
                    Else
                        TraceOption = TraceOption And Not JTTraceOptions_Enum.CommandOnly_TraceOption
                    End If
                End If
            End Set
        End Property

        Public Property TraceResponse As Boolean
            Get
                ' Tests bit 2 the same way; with TraceOption = 1, 1 And 2 = 0, so the result is
                ' False.
                Return (TraceOption And JTTraceOptions_Enum.ResponseOnly_TraceOption) = JTTraceOptions_Enum.ResponseOnly_TraceOption
            End Get
            Set(value As Boolean)
                If value <> TraceResponse Then
                    If value Then
                        TraceOption = TraceOption Or JTTraceOptions_Enum.ResponseOnly_TraceOption
                    Else
                        TraceOption = TraceOption And Not JTTraceOptions_Enum.ResponseOnly_TraceOption
                    End If
                End If
            End Set
        End Property

#End Region

    End Class
End Namespace
