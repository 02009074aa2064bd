''' <summary>
''' Declares plain data holders with no methods; the only link among them shown here is that
''' SoMePost keeps its media entries as a list of MediaData.
''' </summary>
Public Class UserDatas
    Property username As String
    Property userid As String
    Property email As String
    Property customername As String
    Property customerid As String
    Property isuseradmin As Boolean
    Property vorname As String
    Property nachname As String
    Property webseite As String
    Property personalimage As String
    Property displayname As String
    ''' <summary>
    ''' The New initializer creates an empty list with each instance, so callers can Add to memadirs
    ''' without creating it first.
    ''' </summary>
    Property memadirs As New List(Of String)
    Property sector As String
    Property layouts As String
    Property permission As String
    Property licvalid As Boolean
    Property lictype As String
    Property licdevicecount As Integer
    Property licdevices As String
    Property licmodel As String
    Property licexpiredate As String
    Property jwt As String
    Property rjwt As String
End Class
Public Class uploadjson
    ''' <summary>
    ''' These nine String properties have no initializer, so each stays Nothing until assigned.
    ''' </summary>
    Property _1 As String
    Property _2 As String
    Property _3 As String
    Property _4 As String
    Property _5 As String
    Property _6 As String
    Property _7 As String
    Property _8 As String
    Property _9 As String
End Class
Public Class SoMePost
    ''' <summary>
    ''' SoMePost uses public fields with empty-string defaults, so an unfilled field reads as ""
    ''' rather than Nothing.
    ''' </summary>
    Public titlehtml As String = ""
    Public titletext As String = ""
    Public descriptionhtml As String = ""
    Public descriptiontext As String = ""
    Public linktostory As String = ""
    Public medias As New List(Of MediaData)
    Public lastwrite As String = ""
    Public filename As String = ""
    Public foldername As String = ""
    Public filenameoext As String = ""
    ''' <summary>
    ''' The page count is kept as text and starts at "1", not as a number.
    ''' </summary>
    Public pagecount As String = "1"
End Class
Public Class MediaData
    Public src As String = ""
    Public type As String = ""
    Public provider As String = ""
    Public tts As String = ""
End Class
Public Class WebData
    Public Property RSSFeedPath As String
    Public Property RSSFeedName As String
    Public Property RSSFeedID As String
    Public Property UserSortOrder As String
    Public Property UserID As String
    ''' <summary>
    ''' UserName and DisplayName are fields, not properties, so code that enumerates only properties
    ''' through reflection or binding will not see them.
    ''' </summary>
    Public UserName As String
    Public DisplayName As String
    Public Property CC As String
    Public Property AbsenderName As String
    Public Property Betreff As String
    Public Property hash As String
End Class
Public Class cosWildCard
    Public Property useit As Boolean = False
    Public Property start As Boolean = False
    ''' <summary>
    ''' The brackets are required because End is a reserved word in Visual Basic.
    ''' </summary>
    Public Property [end] As Boolean = False
    Public Property amount As Integer = 0
    Public Property basestring As String = ""
    Public Property Description As String = ""
End Class
Public Class allUse
    Public Property succeeded As String = ""
    Public Property rootFolder As String = ""
    Public Property matchedFolder As String = ""
    Public Property renameFolder As String = ""
End Class
Public Class costs
    Property id As String
    Property name As String
    Property description As String
    Property daytype As String
    ''' <summary>
    ''' Like jobids below, weekdays starts as an empty list rather than Nothing.
    ''' </summary>
    Property weekdays As New List(Of String)
    Property specialday As String
    Property timetype As String
    ''' <summary>
    ''' These TimeSpan and Date members are value types, so when unset they hold TimeSpan.Zero and
    ''' Date.MinValue instead of Nothing.
    ''' </summary>
    Property starttime As TimeSpan
    Property endtime As TimeSpan
    Property datetype As String
    Property startdate As Date
    Property enddate As Date
    Property jobtype As String
    Property jobids As New List(Of String)
End Class
