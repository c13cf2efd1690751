Imports System.Threading

''' <summary>
''' 线程扩展模块
''' </summary>
''' <remarks></remarks>
Friend Module ThreadExtensions
    ''' <summary>
    ''' 检查线程是不是运行的
    ''' </summary>
    ''' <param name="t"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    Function IsRunning(t As Thread) As Boolean
        ' Nothing gives False instead of throwing. A thread that was never started or has already
        ' ended also gives False.
        Return Not (t Is Nothing) AndAlso t.IsAlive
    End Function

End Module
