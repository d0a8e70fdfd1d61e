''' <summary>
''' The members of CommonConstant that only MelroVan uses. SyteTro's CommonConstant.vb is compiled
''' in as a link and holds the paths the two parts share; the members here that read those paths
''' are properties, as the linked file's fields may be initialised after this file's.
''' </summary>
Partial Public Class CommonConstant
    ''' <summary>
    ''' The application's main window. A property, so that this class holds no WPF field; read
    ''' through the application's dispatcher, as download callbacks read it from their threads.
    ''' </summary>
    Public Shared ReadOnly Property MainForm As MainWindow
        Get
            Return Application.Current.Dispatcher.Invoke(Function() TryCast(Application.Current.MainWindow, MainWindow))
        End Get
    End Property

    ''' <summary>
    ''' Administrator mode: tiles are selected and edited instead of opened.
    ''' </summary>
    Public Shared UseRoot As Boolean = False

    ''' <summary>
    ''' The design server's address, read on first use from the "server" property of Settings.xml.
    ''' </summary>
    Public Shared Property ServerSite As String
        Get
            If ServerSiteValue Is Nothing Then ServerSiteValue = ReadServerSite()
            Return ServerSiteValue
        End Get
        Set(value As String)
            ServerSiteValue = value
        End Set
    End Property
    Private Shared ServerSiteValue As String = Nothing

    ''' <summary>
    ''' The signed-in account's company name, sent with feedback.
    ''' </summary>
    Public Shared Company As String = ""

    ''' <summary>
    ''' The enterprise server's hardware code; empty where no enterprise server is set.
    ''' </summary>
    Public Shared LocalServerSN As String = ""

    Public Shared ReadOnly Property RenderCachePath As String
        Get
            Return IO.Path.Combine(CachePath, "Render")
        End Get
    End Property

    Private Shared Function ReadServerSite() As String
        Dim site As String = New SettingHelper("Settings.xml").GetProperty("server")
        If site = "" Then Return "https://design.example"
        Return site.TrimEnd("/"c)
    End Function
End Class
