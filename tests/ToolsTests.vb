Imports System.Reflection

Public Class ToolsTests
    Public Enum enColor
        Red
        Green
    End Enum

    Public Class Sample
        Public Name As String
        Public Color As enColor
        Public Property Qty As Integer
        ''' <summary>
        ''' Backs the indexed Tag property; Get answers Nothing for a missing key instead of letting
        ''' the dictionary throw, and Set adds or overwrites.
        ''' </summary>
        Private _tags As New Dictionary(Of String, String)
        Public Property Tag(pKey As String) As String
            Get
                Return If(_tags.ContainsKey(pKey), _tags(pKey), Nothing)
            End Get
            Set(value As String)
                _tags(pKey) = value
            End Set
        End Property
    End Class

    <Fact>
    Public Sub Chrono_StopValueLapsToString()
        Dim c As New clsChrono()
        c.Start()
        Threading.Thread.Sleep(30)
        c.Stop()
        Dim v = c.Value
        Threading.Thread.Sleep(20)
        ' After Stop the value is frozen, so a read 20 ms later still matches.
        Assert.Equal(v, c.Value)
        ' Value counts 100 ns ticks, as the division by 10,000,000 below shows: 30 ms gives at
        ' least 300,000, and 2 s is the slack allowed.
        Assert.InRange(v, 300000L, 20000000L)
        ' ValueSeconds is Value in seconds to two places, e.g. 312,345 ticks gives 0.0312345,
        ' shown as 0.03.
        Assert.Equal(Math.Round(v / 10000000, 2), c.ValueSeconds)

        Dim lap As New clsChrono(True, True)
        Threading.Thread.Sleep(50)
        Assert.True(lap.Value >= 500000)
        ' Both assertions hold only if the first read of Value on this chrono began a new lap,
        ' leaving the second read near zero.
        Assert.True(lap.Value < 500000)

        Dim s = c.ToString()
        Assert.Equal(v, c.Value)
        Assert.EndsWith(" = " & c.ValueSeconds.ToString & " secs", s)
        Assert.StartsWith(c.StartTime.ToString() & " -> ", s)
    End Sub

    <Fact>
    Public Sub AddDistinct_SkipsEqualItems()
        Dim l As New IXVINORCollectionArrayList
        l.AddDistinct("a")
        l.AddDistinct("a")
        l.AddDistinct(1)
        l.AddDistinct(1)
        ' Equal items are skipped and insertion order is kept, so "a" and 1 appear once each.
        Assert.Equal(New Object() {"a", 1}, l.ToArray)
    End Sub

    <Fact>
    Public Sub Reflector_GetSetMembers()
        Dim o As Object = New Sample With {.Name = "a", .Qty = 5}
        Dim fName = ReflectorTools.GetMemberInfo(o, "Name")
        Dim pQty = ReflectorTools.GetMemberInfo(GetType(Sample), "Qty")
        Dim pTag = ReflectorTools.GetMemberInfo(o, "Tag")
        Assert.Equal(GetType(String), ReflectorTools.GetMemberValueType(fName))
        Assert.Equal(GetType(Integer), ReflectorTools.GetMemberValueType(pQty))
        Assert.False(ReflectorTools.MemberWithParamaters(fName))
        ' Tag takes a key, so it counts as a member with parameters; the plain field Name does
        ' not.
        Assert.True(ReflectorTools.MemberWithParamaters(pTag))

        ReflectorTools.SetValueInMember(o, pQty, 7)
        ReflectorTools.SetValueInMember(o, pTag, "x", {"k"})
        Assert.Equal(7, ReflectorTools.GetValueInMemberObject(o, pQty))
        Assert.Equal("x", ReflectorTools.GetValueInMemberObject(o, pTag, {"k"}))
        Assert.Equal("a", ReflectorTools.GetValueInMemberObject(o, fName))

        Dim m As MemberInfo = GetType(Sample).GetMethod("ToString")
        ' A method has no value type; Assert.Throws(Of Exception) passes only for exactly
        ' System.Exception, not a derived type.
        Assert.Throws(Of Exception)(Function() ReflectorTools.GetMemberValueType(m))
    End Sub

    <Fact>
    Public Sub Reflector_SetFromDataRow()
        Dim dt As New DataTable
        dt.Columns.Add("Color", GetType(String))
        dt.Columns.Add("Qty", GetType(Object))
        dt.Columns.Add("Libelle", GetType(String))
        Dim r = dt.Rows.Add("Green", "5", "b")
        Dim o As Object = New Sample With {.Name = "a", .Qty = 5}
        Dim t = GetType(Sample)

        Assert.True(ReflectorTools.SetValueInMemberFromDataRow(o, t.GetMember("Color")(0), r))
        Assert.Equal(enColor.Green, DirectCast(o, Sample).Color)
        ' Qty's column holds the string "5" in an Object column; the test expects this call to
        ' report False.
        Assert.False(ReflectorTools.SetValueInMemberFromDataRow(o, t.GetMember("Qty")(0), r))
        ' The last argument names the source column, so Name is filled from Libelle.
        Assert.True(ReflectorTools.SetValueInMemberFromDataRow(o, t.GetMember("Name")(0), r, "Libelle"))
        Assert.Equal("b", DirectCast(o, Sample).Name)
        r("Qty") = DBNull.Value
        r("Color") = DBNull.Value
        Assert.False(ReflectorTools.SetValueInMemberFromDataRow(o, t.GetMember("Qty")(0), r))
        Assert.False(ReflectorTools.SetValueInMemberFromDataRow(o, t.GetMember("Color")(0), r))
        ' DBNull cells report False and leave the members as they were.
        Assert.Equal(5, DirectCast(o, Sample).Qty)
        Assert.Equal(enColor.Green, DirectCast(o, Sample).Color)
    End Sub
End Class
