''' <summary>
''' Hashes a password string with MD5 or SHA1 through the forms-authentication helper. The format's
''' enum name is passed as the algorithm name, and the result is returned as a hexadecimal string
''' with no salt.
''' </summary>
Friend NotInheritable Class PasswordHasher

    ''' <summary>
    ''' 获取 32位MD5密码
    ''' </summary>
    ''' <param name="password"></param>
    ''' <returns></returns>
    Friend Shared Function HashMd5(password As String) As String
        Dim passwordHashType = System.Web.Configuration.FormsAuthPasswordFormat.MD5
        ' The enum's name, such as MD5, is the algorithm string the helper accepts.
        Dim type = passwordHashType.ToString
#Disable Warning CS0618 ' 类型或成员已过时
        Dim hash = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(password, type)
#Enable Warning CS0618 ' 类型或成员已过时
        Return hash
    End Function
    ''' <summary>
    ''' 获取SHA1密码
    ''' </summary>
    ''' <param name="password"></param>
    ''' <returns></returns>
    Friend Shared Function HashSha1(password As String) As String
        Dim passwordHashType = System.Web.Configuration.FormsAuthPasswordFormat.SHA1
        Dim type = passwordHashType.ToString
#Disable Warning CS0618 ' 类型或成员已过时
        Dim hash = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(password, type)
#Enable Warning CS0618 ' 类型或成员已过时
        Return hash
    End Function

End Class
