' Wraps an object in a remoting transparent proxy, so each call made through the proxy is logged
' to the console before and after it runs on the real instance. Create builds the proxy. Invoke
' receives each call as a message, runs the method by reflection and returns the result or the
' exception as a ReturnMessage. As with any RealProxy, T must be an interface or a
' MarshalByRefObject type.
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Remoting.Messaging
Imports System.Reflection
Imports System.Runtime.Remoting

Public Class ProxyHelper(Of T)
    Inherits RealProxy

    Private ReadOnly _instance As T

    Private Sub New(instance As T)
        MyBase.New(GetType(T))
        _instance = instance
    End Sub


    Public Shared Function Create(instance As T) As T
        Return DirectCast((New ProxyHelper(Of T)(instance)).GetTransparentProxy(), T)
    End Function

    Public Overrides Function Invoke(msg As System.Runtime.Remoting.Messaging.IMessage) As System.Runtime.Remoting.Messaging.IMessage
        Dim methodCall = DirectCast(msg, IMethodCallMessage)

        Dim method = DirectCast(methodCall.MethodBase, MethodInfo)

        Try
            Console.WriteLine("Before invoke: " & method.Name)
            Dim result = method.Invoke(_instance, methodCall.InArgs)
            Console.WriteLine("After invoke: " & method.Name)
            ' Out arguments are Nothing with count 0, so ByRef results never reach the caller.
            Return New ReturnMessage(result, Nothing, 0, methodCall.LogicalCallContext, methodCall)
        Catch e As Exception
            Console.WriteLine("Exception: " & e.ToString())

            ' Reflection wraps the target's exception; unwrapping it lets the caller see the
            ' original one.
            If TypeOf e Is TargetInvocationException AndAlso e.InnerException IsNot Nothing Then
                Return New ReturnMessage(e.InnerException, TryCast(msg, IMethodCallMessage))
            Else
                Return New ReturnMessage(e, TryCast(msg, IMethodCallMessage))
            End If
        End Try
    End Function
End Class
