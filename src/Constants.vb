Public Class Constants
    Public Const bCloudsOriginal As Byte = 0
    Public Const bCloudsHalf As Byte = 1
    Public Const bDarksideOriginal As Byte = 2
    Public Const bDarksideHalf As Byte = 3

    Public Const bCloudsTOC As Byte = 0
    Public Const bDarksideTOC As Byte = 1
End Class
