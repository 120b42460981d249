Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Steps a staff takes on the purchase-request page, as a browser takes them.</summary>
Public Module Steps
    Public ReadOnly Passwords As New Dictionary(Of String, String) From {{"manager", "manager1"}, {"buyer", "buyer1"}, {"clerk", "clerk1"}}

    ''' <summary>Signs in with no open document left for this staff: the page shows no document.</summary>
    Public Function Fresh(staff As String) As Browser
        Sql("UPDATE document d JOIN staffs s ON s.StaffID=d.InsertStaffID SET d.DocumentStatus=99 WHERE s.StaffCode='" & staff & "' AND d.DocumentStatus IN (0,1)")
        Return Browser.SignIn(staff, Passwords(staff))
    End Function

    ''' <summary>Creates a document and saves its header with vendor 1 (group 1): the page stands at Action=2.</summary>
    Public Function WorkingDocument(staff As String) As Browser
        Dim b = Fresh(staff).Submit("btnCreateDocument")
        b.Submit("ddlVendorGroup", Values("ddlVendorGroup", "1"))
        b.Submit("ddlVendor", Values("ddlVendor", "1"))
        Return b.Submit("btnSave")
    End Function

    ''' <summary>Types a code, sets the given fields one change at a time, and saves the line.</summary>
    Public Function AddLine(b As Browser, code As String, ParamArray changes() As String) As Browser
        b.Submit("txtCode", Values("txtCode", code))
        For i = 0 To changes.Length - 1 Step 2
            b.Submit(changes(i), Values(changes(i), changes(i + 1)))
        Next
        Return b.Submit("btnSaveMaterial")
    End Function

    Public Function Values(ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    Public Function DocumentID(b As Browser) As String
        Return b.Query("DocumentID")
    End Function

    Public Function Column(b As Browser, query As String) As String
        Return Sql(query.Replace("@doc", DocumentID(b)).Replace("@shop", b.Query("DocumentShopID")))
    End Function

    ''' <summary>The DocDetailIDs of the line checkboxes the page shows.</summary>
    Public Function LineIDs(b As Browser) As List(Of String)
        Return Regex.Matches(b.Html, "name=""chk"" value=""(\d+)""").Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    Public Function Hidden(b As Browser, id As String) As Boolean
        Return b.Tag(id) Is Nothing OrElse b.Tag(id).Replace(" ", "").Contains("display:none")
    End Function

    Public Function Disabled(b As Browser, id As String) As Boolean
        Return b.Tag(id).Contains("disabled")
    End Function
End Module
