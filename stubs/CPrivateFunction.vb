' Stand-in for the host's private-function runner: loads a module from the application folder and
' calls its public Shared function.
Imports System.IO
Imports System.Reflection
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel

Namespace MIDETRA.DTM.PrivateFunctions

    Public Class CPrivateFunction

        Public Delegate Function PrivFuncDelegate(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Boolean

        Private m_Method As MethodInfo = Nothing

        Public Property ModuleName() As String
        Public Property Name() As String

        ''' <summary>
        ''' Returns 1 when the module holds a public Shared function of that name taking
        ''' (IFunctionArgumentEx(), IAppEnvironment), 0 when it doesn't or can't be loaded.
        ''' </summary>
        Public Function Create(ByVal astrModule As String, ByVal astrName As String, ByVal astrAppPath As String) As Integer
            ModuleName = astrModule
            Name = astrName
            Dim aSignature() As Type = {GetType(IFunctionArgumentEx()), GetType(IAppEnvironment)}
            Try
                For Each aType As Type In Assembly.LoadFrom(Path.Combine(astrAppPath, astrModule)).GetExportedTypes()
                    m_Method = aType.GetMethod(astrName, BindingFlags.Public Or BindingFlags.Static, Nothing, aSignature, Nothing)
                    If m_Method IsNot Nothing Then Return 1
                Next
            Catch ex As IOException
            End Try
            Return 0
        End Function

        Public Function Execute(ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As CProcessValue
            Return New CVariantValue(m_Method.Invoke(Nothing, New Object() {aArgs, aEnvironment}))
        End Function

        Public Shared Function Update(ByVal apUpdate As PrivFuncDelegate, ByVal aArgs() As IFunctionArgumentEx, ByVal aEnvironment As IAppEnvironment) As Boolean
            Return apUpdate(aArgs, aEnvironment)
        End Function
    End Class

End Namespace
