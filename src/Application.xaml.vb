Imports Microsoft.VisualBasic.ApplicationServices

Class Application

    ''' <summary>
    ''' Product name, version and copyright of this program, read by My.Application.Info.
    ''' </summary>
    Public ReadOnly Property Info As New AssemblyInfo(GetType(Application).Assembly)

End Class
