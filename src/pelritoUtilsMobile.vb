Imports System.IO

Public Module pelritoUtilsMobile
    ''' <summary>The device's model name as its operating system reports it; "" when it can't be read.</summary>
    Public Function GetDeviceModel() As String
        Try
            Return File.ReadAllText("/sys/class/dmi/id/product_name").Trim
        Catch
            Return ""
        End Try
    End Function
End Module
