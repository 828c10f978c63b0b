' Connects a caller's EventHandler(Of DbInfoMessageEventArgs) to whatever info-message event a
' DbConnection provider exposes, found by reflection. AddInfoMessageHandler wraps the caller's
' handler in an instance, tries an InfoMessage event first and then a Notice event, and returns
' the instance either way. Provider events arrive at InfoMessageHandler, which converts their
' arguments. Code that produces its own messages calls InternalInfoMessageHandler with plain text.
Imports System.Data.Common
Imports System.Reflection

Namespace DbCore
    Friend Class DbInfoMessageHandler

        ''' <summary>
        ''' Nothing when no handler was given, in which case both entry points do nothing.
        ''' </summary>
        Private ReadOnly _InfoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)
        Public Sub New(infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs))
            Me._InfoMessageHandler = infoMessageHandler
        End Sub

        ''' <summary>
        ''' The (Object, EventArgs) signature lets CreateDelegate bind this method to provider event
        ''' types whose argument classes derive from EventArgs.
        ''' </summary>
        Public Sub InfoMessageHandler(sender As Object, e As EventArgs)
            If _InfoMessageHandler IsNot Nothing Then
                _InfoMessageHandler.Invoke(sender, New DbInfoMessageEventArgs(e))
            End If
        End Sub

        ''' <summary>
        ''' This Subroutine is called from a command or connection
        ''' </summary>
        Public Sub InternalInfoMessageHandler(message As String)
            If _InfoMessageHandler IsNot Nothing Then
                Dim e As New DbInfoMessageEventArgs(message)
                ' The handler instance itself is passed as sender, not the connection.
                _InfoMessageHandler.Invoke(Me, e)
            End If
        End Sub

        Friend Shared Function AddInfoMessageHandler(connection As DbConnection, infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)) As DbInfoMessageHandler
            If infoMessageHandler Is Nothing Then
                Return Nothing
            End If
            Dim dbHandler As New DbInfoMessageHandler(infoMessageHandler)
            ' Notice is tried only when InfoMessage is absent or could not be attached. The
            ' instance is returned even if neither worked, so InternalInfoMessageHandler stays
            ' usable.
            If Not AttachInfoMessageHandler(connection, dbHandler) Then
                AttachPostgreSqlInfoMessageHandler(connection, dbHandler)
            End If
            Return dbHandler

        End Function

        Friend Shared Function AttachInfoMessageHandler(connection As DbConnection, dbHandler As DbInfoMessageHandler) As Boolean
            Try
                Dim eventInfo As EventInfo = connection.GetType().GetEvent("InfoMessage")
                If eventInfo Is Nothing Then
                    Return False
                End If
                Dim handlerType As Type = eventInfo.EventHandlerType
                Dim method As MethodInfo = dbHandler.GetType().GetMethod("InfoMessageHandler")
                If method Is Nothing Then
                    Return False
                End If
                ' CreateDelegate builds a delegate of the event's own type, bound to this
                ' dbHandler instance. A signature that does not fit raises ArgumentException,
                ' which is caught below.
                Dim InfoMessageHandler As [Delegate] = [Delegate].CreateDelegate(handlerType, dbHandler, method)
                ' Delegates compare equal by target and method. Removing first therefore only
                ' prevents a double subscription when the same dbHandler instance is attached
                ' again; a new instance is never matched.
                eventInfo.RemoveEventHandler(connection, InfoMessageHandler)        ' to avoid duplicates
                eventInfo.AddEventHandler(connection, InfoMessageHandler)
                Return True
            Catch ex As ArgumentException
            Catch ex As MemberAccessException
            Catch ex As System.Reflection.AmbiguousMatchException
            Catch ex As System.Security.SecurityException
                ' do nothing
            End Try
            ' Reached after any of the caught reflection or security exceptions, so the caller
            ' treats the event as not attached.
            Return False

        End Function

        Friend Shared Function AttachPostgreSqlInfoMessageHandler(connection As DbConnection, dbHandler As DbInfoMessageHandler) As Boolean
            Try
                ' Same steps as AttachInfoMessageHandler, but for the event named Notice.
                Dim eventInfo As EventInfo = connection.GetType().GetEvent("Notice")
                If eventInfo Is Nothing Then
                    Return False
                End If
                Dim handlerType As Type = eventInfo.EventHandlerType
                Dim method As MethodInfo = dbHandler.GetType().GetMethod("InfoMessageHandler")
                If method Is Nothing Then
                    Return False
                End If
                Dim InfoMessageHandler As [Delegate] = [Delegate].CreateDelegate(handlerType, dbHandler, method)
                eventInfo.RemoveEventHandler(connection, InfoMessageHandler)        ' to avoid duplicates
                eventInfo.AddEventHandler(connection, InfoMessageHandler)
                Return True
            Catch ex As ArgumentException
            Catch ex As MemberAccessException
            Catch ex As System.Reflection.AmbiguousMatchException
            Catch ex As System.Security.SecurityException
                ' do nothing
            End Try
            Return False

        End Function

    End Class

End Namespace
