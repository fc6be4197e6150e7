''' <summary>
''' Groups several commands so they are executed and undone as a single step.
''' </summary>
Public Class CompositeCommand
    Implements ICommand

    Private commands As List(Of ICommand)
    Private description As String
    ''' <summary>
    ''' UnExecute never clears this flag, so AddCommand stays blocked after an undo as well.
    ''' </summary>
    Private hasExecuted As Boolean

    ''' <summary>
    ''' Creates a new composite command with the given description.
    ''' </summary>
    Public Sub New(description As String)
        commands = New List(Of ICommand)()
        hasExecuted = False
        Me.description = description
    End Sub

    ''' <summary>
    ''' Adds a command; not allowed once the composite has been executed.
    ''' </summary>
    Public Sub AddCommand(command As ICommand)
        If hasExecuted Then
            ' A command added after Execute would never have run, yet UnExecute would still
            ' undo it.
            Throw New InvalidOperationException()
        End If
        commands.Add(command)
    End Sub

    ''' <summary>
    ''' Executes all commands in the order they were added.
    ''' </summary>
    Public Sub Execute() Implements ICommand.Execute
        For Each command As ICommand In commands
            command.Execute()
        Next
        ' Set only after every child has run; if a child throws, the flag stays False and the
        ' children before it remain applied.
        hasExecuted = True
    End Sub

    ''' <summary>
    ''' Undoes all commands in reverse order.
    ''' </summary>
    Public Sub UnExecute() Implements ICommand.UnExecute
        ' Undo runs last to first so each command sees the state its own Execute left behind;
        ' commands A, B, C are undone as C, B, A.
        For i As Integer = commands.Count - 1 To 0 Step -1
            commands(i).UnExecute()
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return description
    End Function

    ''' <summary>
    ''' Gets the number of commands in this composite.
    ''' </summary>
    Public ReadOnly Property CommandCount As Integer
        Get
            Return commands.Count
        End Get
    End Property
End Class
