''' <summary>
''' Encodes and decodes messages of four fields joined by CommonConstant.ApiSplit: title, type as an
''' integer, file path and extra data. ToString writes the fields in the same order that Parse reads
''' them. A nested structure mirrors the Win32 COPYDATASTRUCT and marshals its text as ANSI.
''' </summary>
Public Class CopyDataHelper

    Public Class MessageHelper
        Property Title As String = "MelroVan"
        Property MessageType As MessageEnum = MessageEnum.None
        Property FilePath As String = ""
        Property Data2 As String = ""

        Sub New()

        End Sub
        Sub New(ByVal Str As String)
            Parse(Str)
        End Sub


        Sub Parse(ByVal Str As String)
            Dim split = Str.Split(New String() {CommonConstant.ApiSplit}, StringSplitOptions.None)
            ' Any other field count is ignored, so the properties keep their defaults or earlier
            ' values.
            If split.Length = 4 Then
                Title = split(0)
                ' The text is converted implicitly to the enum, so "1" gives Insert.
                MessageType = split(1)
                FilePath = split(2)
                Data2 = split(3)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return Title & CommonConstant.ApiSplit & CInt(MessageType) & CommonConstant.ApiSplit & FilePath & CommonConstant.ApiSplit & Data2
        End Function

        Public Enum MessageEnum
            None
            Insert
        End Enum
    End Class

    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr ' Pointer
        Public cbData As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> Public lpData As String
    End Structure

End Class
