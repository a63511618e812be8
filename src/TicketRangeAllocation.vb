Imports System.IO
Imports System.Web.Hosting

Namespace HHQuery
    Public Class ValidateTicketRangeRequest
        Public Property handheldid As String
        Public Property userloginname As String
        Public Property organisationid As Integer
    End Class

    Public Class ValidateTicketRangeResponse
        Public Property isvalid As Boolean
        Public Property rangestart As Long
        Public Property rangeend As Long
        Public Property message As String
    End Class
End Namespace

''' <summary>
''' Checks that a ticket range is allocated to a handheld, for that organisation and user. The
''' allocations are the lines of App_Data/TicketRanges.csv: handheld id, organisation id, user login
''' name, first ticket number, last ticket number.
''' </summary>
Public Class TicketRangeAllocation

    ''' <summary>
    ''' The file is read again on every call, its first line is skipped as a header, and the first
    ''' line that matches handheld, organisation and user wins.
    ''' </summary>
    Public Function ValidateTicketRangeAllocation(request As HHQuery.ValidateTicketRangeRequest) As HHQuery.ValidateTicketRangeResponse
        Dim response As New HHQuery.ValidateTicketRangeResponse
        ' A blank id returns isvalid False without touching the file.
        If String.IsNullOrWhiteSpace(request.handheldid) Then
            response.message = "No handheld id given"
            Return response
        End If

        Dim handheldFound As Boolean = False
        ' A missing file throws FileNotFoundException to the caller.
        For Each line As String In File.ReadLines(HostingEnvironment.MapPath("~/App_Data/TicketRanges.csv")).Skip(1)
            ' Splitting on commas honours no quoting, so a field that holds a comma shifts every
            ' column after it.
            Dim fields As String() = line.Split(","c).Select(Function(f) f.Trim()).ToArray()
            ' Lines with fewer than five fields are skipped; the handheld id matches after
            ' trimming and with case ignored.
            If fields.Length < 5 OrElse Not String.Equals(fields(0), request.handheldid.Trim(), StringComparison.OrdinalIgnoreCase) Then Continue For
            handheldFound = True
            ' The organisation is compared as text, so 007 in the file does not match
            ' organisationid 7; the login name ignores case, but the request's value is not
            ' trimmed.
            If fields(1) = request.organisationid.ToString() AndAlso String.Equals(fields(2), request.userloginname, StringComparison.OrdinalIgnoreCase) Then
                response.isvalid = True
                ' CLng throws on a range bound that is not a number.
                response.rangestart = CLng(fields(3))
                response.rangeend = CLng(fields(4))
                Return response
            End If
        Next

        ' The message tells a handheld listed only for other users or organisations apart from one
        ' not listed at all.
        response.message = If(handheldFound, "The ticket range of handheld " & request.handheldid & " is not allocated to this user and organisation",
                                             "No ticket range is allocated to handheld " & request.handheldid)
        Return response
    End Function
End Class
