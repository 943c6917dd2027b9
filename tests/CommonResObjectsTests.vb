Imports System.Windows.Forms

''' <summary>
''' Checks the shared progress event, the keyed dictionary, the ActiveForms registry, and the
''' TelvaRaClient lookup by name with its enum operators.
''' </summary>
Public Class CommonResObjectsTests
    <Fact>
    Public Sub ReportsProgressToHandlers()
        Dim got As New List(Of String)
        Dim handler As ProgressFeedBackEventHandler = Sub(s, e) got.Add(e.Message & " " & e.CurrentValue & "/" & e.MaxValue)
        ' Raising the event with no handler attached must not fail, and it reaches nobody.
        CommonRes.OnProgresFeedBack(Me, New ProgressFeedBackEventArgs("none", 1, 0))
        AddHandler CommonRes.ProgressFeedBack, handler
        ' The arguments are the message, the maximum, then the current value.
        CommonRes.OnProgresFeedBack(Me, New ProgressFeedBackEventArgs("Load", 10, 3))
        CommonRes.OnProgresFeedBack(Me, New ProgressFeedBackEventArgs("Save", 10, 10))
        RemoveHandler CommonRes.ProgressFeedBack, handler
        Assert.Equal({"Load 3/10", "Save 10/10"}, got.ToArray())
    End Sub

    <Fact>
    Public Sub KeyedDictionaryAndActiveForms()
        Dim d As New CommonRes.TelvaRaDictionary
        d.Add("one", "k1")
        d.Add("two", "k2")
        ' Adding under an existing key replaces its value, so one gives way to uno, and Count
        ' stays at 3 after the indexer sets k3.
        d.Add("uno", "k1")
        d("k3") = "three"
        d.Remove("missing")
        Assert.Equal(3, d.Count)
        Assert.Equal("uno", d("k1"))
        Assert.Null(d("missing"))
        ' A missing key and a Nothing key both read as Nothing instead of throwing.
        Assert.Null(d(Nothing))
        Assert.Equal(-1, d.IndexOf("none"))

        Dim closed As New List(Of String)
        For Each name In {"A", "B"}
            Dim f As New Form With {.Text = name}
            AddHandler f.FormClosed, Sub(s, e)
                                         closed.Add(CType(s, Form).Text)
                                         ' Each form removes itself from the registry by its text
                                         ' key when it closes, which is how Count reaches 0.
                                         ActiveForms.Forms.Remove(CType(s, Form).Text)
                                     End Sub
            f.Show()
            ActiveForms.Forms.Add(f, name)
        Next
        Assert.Equal(2, ActiveForms.Forms.Count)
        ActiveForms.CloseAll()
        ' A second CloseAll on the emptied registry must do nothing.
        ActiveForms.CloseAll()
        Assert.Equal(0, ActiveForms.Forms.Count)
        Assert.Equal({"A", "B"}, closed.OrderBy(Function(x) x).ToArray())
    End Sub

    <Fact>
    Public Sub ClientFromName()
        Dim sped As New TelvaRaClient("SPED")
        Dim telraria As New TelvaRaClient("telraria")
        Dim unknown As New TelvaRaClient("nobody")
        ' Client names match regardless of case.
        Assert.Equal(TelvaRaClients.Sped, sped.Client)
        Assert.Equal("Фирма Ета", sped.CompanyName)
        Assert.Equal("Ета", sped.ShortName)
        Assert.Equal(TelvaRaClients.LorveriaRaztovarna, New TelvaRaClient("tovaroraztovarna").Client)
        Assert.True(sped.IsCustomsWarehouse())
        Assert.False(telraria.IsCustomsWarehouse())
        Assert.True(sped.IsAnyOf(TelvaRaClients.Telraria, TelvaRaClients.Sped))
        Assert.False(telraria.IsAnyOf())
        Assert.True(sped = TelvaRaClients.Sped)
        Assert.True(telraria <> TelvaRaClients.Sped)
        ' The clients combine as flags: And is true when a bit is shared, and Xor of a client with
        ' itself is false.
        Assert.True(sped And (TelvaRaClients.Sped Or TelvaRaClients.Telraria))
        Assert.False(telraria And TelvaRaClients.Sped)
        Assert.False(unknown Or TelvaRaClients.None)
        Assert.False(sped Xor TelvaRaClients.Sped)
        Assert.Equal(TelvaRaClients.None, unknown.Client)
        Assert.Null(unknown.CompanyName)
    End Sub
End Class
