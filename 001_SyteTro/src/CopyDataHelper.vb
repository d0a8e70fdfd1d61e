''' <summary>
''' Describes the WM_COPYDATA payload, whose text is marshalled as an ANSI string, and a message
''' class that converts that text to a title, type, file path and extra data, and back. ToString
''' joins the four fields with CommonConstant.ApiSplit, writing the type as its number. Parse
''' accepts only text that splits into exactly four parts and otherwise keeps the defaults; a
''' non-numeric type part throws.
''' </summary>
Public Class CopyDataHelper
    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> Public lpData As String
    End Structure

    'Message Definition
    Public Class MessageHelper
        Public Property Title As String = "MelroVan"
        Public Property MessageType As MessageEnum = MessageEnum.None
        Public Property FilePath As String = ""
        Public Property Data2 As String = ""

        Public Enum MessageEnum
            None = 0
            Insert = 1
        End Enum

        Public Sub New()

        End Sub

        Public Sub New(Str As String)
            Parse(Str)
        End Sub

        Public Sub Parse(Str As String)
            Dim sp() As String = Str.Split(New String() {CommonConstant.ApiSplit}, StringSplitOptions.None)
            If sp.Length = 4 Then
                Title = sp(0)
                MessageType = CType(CInt(sp(1)), MessageEnum)
                FilePath = sp(2)
                Data2 = sp(3)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return Title & CommonConstant.ApiSplit & CInt(MessageType) & CommonConstant.ApiSplit & FilePath & CommonConstant.ApiSplit & Data2
        End Function

    End Class

End Class
