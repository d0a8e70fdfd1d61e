Public Class MarqueeAPI
    ''' <summary>
    ''' The banners, from the server's "style|arg|image address" lines; lines that MarqueeClass.Parse
    ''' rejects are left out, and a failed call gives an empty array.
    ''' </summary>
    Public Shared Function GetMarquee() As MarqueeClass()
        Return Http.PostLines(CommonConstant.ServerSite & "/MelroVan/API/Marquee.ashx", Http.Fields()).
            Select(Function(Line) MarqueeClass.Parse(Line)).Where(Function(M) M IsNot Nothing).ToArray()
    End Function
End Class
