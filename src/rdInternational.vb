Imports System.Threading
Imports System.Globalization
Imports System.Web

Public Class rdInternational

    Private Shared sPrevUserCulture As String
    Private Shared UserCulture As CultureInfo
    Private Shared SpecificCulture As CultureInfo
    Private Shared sPrevSpecificCulture As String
    ' Each cached name is read and set with its culture, so no request gets another's culture.
    Private Shared ReadOnly oCultureLock As New Object()

    Private Shared sPrevServerCulture As String
    Private Shared ServerCulture As CultureInfo

    ' set culture to ServerCulture, UserCulture or invariant culture
    Enum CultureType
        CULTURE_SERVER
        CULTURE_BROWSER
        CULTURE_INVARIANT
    End Enum
    Shared Sub SetCulture(ByVal Culture As CultureType)
        Select Case Culture
            Case CultureType.CULTURE_SERVER
                Thread.CurrentThread.CurrentCulture = rdInternational.GetServerCulture
            Case CultureType.CULTURE_BROWSER
                Thread.CurrentThread.CurrentCulture = rdInternational.GetUserCulture
            Case CultureType.CULTURE_INVARIANT
                Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        End Select
    End Sub

    Public Shared ReadOnly Property BrowserDecimalCharacter() As String
        Get
            Dim ci As CultureInfo = GetUserCulture()
            Return ci.NumberFormat.NumberDecimalSeparator
        End Get
    End Property

    Public Shared ReadOnly Property BrowserThousandsSeparatorCharacter As String
        Get
            Dim ci As CultureInfo = GetUserCulture()
            Return ci.NumberFormat.NumberGroupSeparator
        End Get
    End Property

    Public Shared ReadOnly Property BrowserListSeparatorCharacter As String
        Get
            Dim ci As CultureInfo = GetUserCulture()
            Dim sListSeparator As String = ci.TextInfo.ListSeparator
            Return sListSeparator
        End Get
    End Property

    Public Shared ReadOnly Property CurrencyToNumber(ByVal CurrencyValue As String) As Double
        Get
            CurrencyValue = CurrencyValue.Replace("$", String.Empty)
            CurrencyValue = CurrencyValue.Replace("¢", String.Empty)
            CurrencyValue = CurrencyValue.Replace("£", String.Empty)
            CurrencyValue = CurrencyValue.Replace("¥", String.Empty)
            CurrencyValue = CurrencyValue.Replace("€", String.Empty)
            Dim dblValue = Double.Parse(CurrencyValue, NumberStyles.Any, CultureInfo.InstalledUICulture)

            Return dblValue
        End Get
    End Property

    Public Shared Function GetUserCulture() As CultureInfo
        Dim sUserLanguage As String = "en-us"
        If Not HttpContext.Current Is Nothing Then
            Try
                sUserLanguage = HttpContext.Current.Request.UserLanguages(0)
            Catch
            End Try

            ' No user language is passed by browser for HttpGet or agents when there is 
            ' no default setting in browser, or if the browser language setting has one low priority
            ' setting, such as FireFox's out of box setting of "en-us,en;q=0.5".
            ' applications who want to specify their culture for agent can use overriding sub UserCulture_Update 
            ' to set the session(rdUserCulture) like below
            Dim sUserCulture As String = HttpContext.Current.Session("rdUserCulture")
            If Not IsNothing(sUserCulture) AndAlso sUserCulture.Length <> 0 Then
                sUserLanguage = sUserCulture
            End If
        End If
        SyncLock oCultureLock
            ' requested same user culture
            If sUserLanguage = sPrevUserCulture Then
                Return UserCulture
            End If
            ' Browser passed an invalide user language name.
            Try
                UserCulture = CultureInfo.CreateSpecificCulture(sUserLanguage)
            Catch
                Try
                    UserCulture = CultureInfo.CreateSpecificCulture(sUserLanguage.Substring(0, sUserLanguage.IndexOf("-")))
                Catch
                    UserCulture = rdInternational.GetServerCulture '' (default) 
                End Try
            End Try
            ' store user language and culture propertyinto local variable for performance
            sPrevUserCulture = sUserLanguage
            Return UserCulture
        End SyncLock
    End Function

    ' used when user language same as report language
    Public Shared Function GetSpecificCulture(ByVal sUserLanguage As String) As CultureInfo
        SyncLock oCultureLock
            ' requested same user culture
            If sUserLanguage = sPrevSpecificCulture Then
                Return SpecificCulture
            End If
            ' Browser passed an invalide user language name.
            Try
                SpecificCulture = CultureInfo.CreateSpecificCulture(sUserLanguage)
            Catch
                Try
                    SpecificCulture = CultureInfo.CreateSpecificCulture(sUserLanguage.Substring(0, sUserLanguage.IndexOf("-")))
                Catch
                    SpecificCulture = rdInternational.GetServerCulture '' (default) 
                End Try
            End Try
            ' store user language and culture propertyinto local variable for performance
            sPrevSpecificCulture = sUserLanguage
            Return SpecificCulture
        End SyncLock
    End Function

    Public Shared Function GetServerCulture() As CultureInfo
        Dim sServerCulture As String = System.Web.HttpContext.Current.Application("rdConstant-ServerCulture")

        ' Setup default Culture
        If IsNothing(sServerCulture) Then Return CultureInfo.InvariantCulture

        ' requested same culture
        If sServerCulture = sPrevServerCulture Then
            Return ServerCulture
        End If

        'Create & cache culture
        ServerCulture = CultureInfo.CreateSpecificCulture(sServerCulture)
        ' store language and culture property into local variable for performance
        sPrevServerCulture = sServerCulture
        Return ServerCulture
    End Function

    Public Shared Function GetSpecificBrowserDateFormat(ByVal sFormat As String) As String
        Dim ci As CultureInfo = GetUserCulture()
        Select Case sFormat
            Case "Short Date"
                Return ci.DateTimeFormat.ShortDatePattern
            Case Else
                Return sFormat
        End Select
    End Function

    Public Shared ReadOnly Property ServerDecimalCharacter() As String
        Get
            Dim ci As CultureInfo = GetServerCulture()
            Return ci.NumberFormat.NumberDecimalSeparator
        End Get
    End Property

    Public Shared ReadOnly Property ServerThousandsCharacter() As String
        Get
            Dim ci As CultureInfo = GetServerCulture()
            Return ci.NumberFormat.NumberGroupSeparator
        End Get
    End Property

End Class
