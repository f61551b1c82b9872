' Models a site record whose dates arrive as text, and a list wrapper for an array of sites. Each
' typed date property parses its text with the invariant culture in a day-only pattern, returning
' Date.MinValue when the text is empty or does not match, and its setter writes the text back in
' that same pattern. Unlike file and folder dates, these carry no time of day.
Imports System.Globalization

Class cHighQSite

    Public Property id As String
    Public Property sitename As String
    Public Property role As String
    Public Property sitedescription As String
    Public Property sitefolderID As String
    Public Property category As cHighQSiteCategory


    Public Property startdate As String

    Public Property enddate As String


    Public Property createddate As String


    Public Property archiveddate As String

    Public Property type As String
    Public Property clientno As String
    Public Property matterno As String
    Public Property landingpage As String
    Public Property link As String
    Public Property status As String


    Public Property siteowner As cHighQUser

    ''' <summary>
    ''' Pattern is two-digit day, abbreviated invariant month name and four-digit year, with no
    ''' time; text that has a time appended fails the exact match and gives Date.MinValue.
    ''' </summary>
    Public Property StartDateDate As Date
        Get
            Dim myCI As CultureInfo = CultureInfo.InvariantCulture
            If String.IsNullOrEmpty(startdate) Then Return Date.MinValue

            Try

                Return Date.ParseExact(startdate, "dd MMM yyyy", myCI)

            Catch ex As Exception

            End Try

            Return Date.MinValue

        End Get
        Set(value As Date)
            ' Writing drops any time of day, so reading back returns midnight of the same day.
            startdate = value.ToString("dd MMM yyyy", CultureInfo.InvariantCulture)
        End Set
    End Property

    ''' <summary>
    ''' Same parsing and fallback as StartDateDate, for enddate.
    ''' </summary>
    Public Property EndDateDate As Date
        Get
            Dim myCI As CultureInfo = CultureInfo.InvariantCulture
            If String.IsNullOrEmpty(enddate) Then Return Date.MinValue

            Try

                Return Date.ParseExact(enddate, "dd MMM yyyy", myCI)

            Catch ex As Exception

            End Try

            Return Date.MinValue
        End Get
        Set(value As Date)
            enddate = value.ToString("dd MMM yyyy", CultureInfo.InvariantCulture)
        End Set
    End Property

    ''' <summary>
    ''' Day-only here, whereas cHighQFile and cHighQFolder parse createddate with hours and minutes.
    ''' </summary>
    Public Property CreatedDateDate As Date
        Get
            Dim myCI As CultureInfo = CultureInfo.InvariantCulture
            If String.IsNullOrEmpty(createddate) Then Return Date.MinValue

            Try

                Return Date.ParseExact(createddate, "dd MMM yyyy", myCI)

            Catch ex As Exception

            End Try

            Return Date.MinValue

        End Get
        Set(value As Date)
            createddate = value.ToString("dd MMM yyyy", CultureInfo.InvariantCulture)
        End Set
    End Property

    ''' <summary>
    ''' Same rule as StartDateDate, for archiveddate.
    ''' </summary>
    Public Property ArchivedDateDate As Date
        Get
            Dim myCI As CultureInfo = CultureInfo.InvariantCulture
            If String.IsNullOrEmpty(archiveddate) Then Return Date.MinValue


            Try

                Return Date.ParseExact(archiveddate, "dd MMM yyyy", myCI)

            Catch ex As Exception

            End Try

            Return Date.MinValue

        End Get
        Set(value As Date)
            archiveddate = value.ToString("dd MMM yyyy", CultureInfo.InvariantCulture)
        End Set
    End Property
End Class

Class cHighQSiteList
    Public Property site As cHighQSite()

    ''' <summary>
    ''' Returns concrete cHighQSite items rather than an interface, as a new list on every read; it
    ''' is empty when the array is missing or empty.
    ''' </summary>
    Public ReadOnly Property MySites As List(Of cHighQSite)
        Get

            If site Is Nothing Then Return New List(Of cHighQSite)
            If site.Count = 0 Then Return New List(Of cHighQSite)

            Dim objList As New List(Of cHighQSite)
            objList.AddRange(site.ToList)
            Return objList

        End Get
    End Property
End Class

''' <summary>
''' The category a site is filed under. Its fields are not read.
''' </summary>
Class cHighQSiteCategory
End Class
