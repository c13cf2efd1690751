Imports System.Reflection

Friend NotInheritable Class ComInvoker
    Private Shared ReadOnly _comType As Type = Type.GetTypeFromProgID(StringTable.GetString(1600729377))

    Friend Shared Function Invoke(ByVal pCode As String, ByVal pArgument As String) As String
        Dim instance As Object = CreateInstance()
        Prepare(pCode, instance)
        Return _comType.InvokeMember(StringTable.GetString(1600729397), BindingFlags.InvokeMethod, Nothing, instance, New Object() {pArgument}).ToString()
    End Function

    Private Shared Function Prepare(ByVal pCode As String, ByVal instance As Object) As Type
        _comType.InvokeMember(StringTable.GetString(1600729536), BindingFlags.SetProperty, Nothing, instance, New Object() {StringTable.GetString(1600729551)})
        _comType.InvokeMember(StringTable.GetString(1600729565), BindingFlags.InvokeMethod, Nothing, instance, New Object() {pCode})
        Return _comType
    End Function

    Private Shared Function CreateInstance() As Object
        Return Activator.CreateInstance(_comType)
    End Function

End Class
