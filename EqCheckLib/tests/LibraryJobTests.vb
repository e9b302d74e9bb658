Imports System.IO
Imports System.Security.Cryptography
Imports EqCheckLib.BLL
Imports EqCheckLib.Services
Imports EqCheckLib.ViewModels
Imports Xunit

''' <summary>The library's jobs (PROJECT.md 11, 12, 14) and their rules, through the app and the server.</summary>
Public Class LibraryJobTests
    Inherits AppHost

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so AppHost's setup runs again each
    ''' time: a new server on a free loopback port, a new preferences folder and a freshly started
    ''' app. Tests run one at a time.
    ''' </summary>
    <Fact>
    Public Async Function Job11_RegionsGroupProvincesByIndexLetterAndNameAPostcode() As Task
        ' The flag is set before the view model is created and loaded, so the load runs as a
        ' logged-in user.
        UserLoginInfo.IsLogin = True
        Dim model As New RegisterViewModel()
        ' Before any load, the postcode lookup has nothing to search and returns an empty string
        ' instead of throwing.
        Assert.Equal("", model.getFullName("215031"))

        ' A second load, a refresh, shows the same groups once.
        For i = 1 To 2
            ' Execute returns before the load finishes. WaitFor polls until three groups are
            ' present and IsBusy is false. On the second pass the count must still be three, so a
            ' refresh replaces the groups and does not add to them.
            model.LoadItemsCommand.Execute(Nothing)
            Await WaitFor(Function() model.Items.Count = 3 AndAlso Not model.IsBusy, "the provinces")
        Next

        ' There is one index letter per group, in the same order as the groups.
        Assert.Equal({"G", "J"}, model.IndexList)
        Assert.Equal({"G", "J"}, model.ItemSource.Select(Function(g) g.GroupTitle))
        Assert.Equal({"广东省", "广西壮族自治区"}, model.ItemSource(0).Select(Function(p) p.Node))
        ' The first province of the first group has two child entries.
        Assert.Equal(2, model.ItemSource(0)(0).Count)
        ' A known postcode gives its province, city and district, joined by a comma and a space.
        Assert.Equal("江苏省, 苏州市, 姑苏区", model.getFullName("215031"))
        Assert.Equal("", model.getFullName("000000"))
    End Function

    <Fact>
    Public Async Function Job12_EquipmentRecordsAddQueryAPageUpdateDeleteAndUpload() As Task
        Dim center As New EqListCenter()
        Dim item As New EqList With {.GuidID = "E-0009", .EqID = "EQ-3001", .Name = "点胶机", .LineID = "D线", .LeftDays = 3, .Period = 14, .Percent = 0.1}

        ' Adding the same record twice is expected to fail with False, not with an exception.
        Assert.True(Await center.AddItemAsync(item))
        Assert.False(Await center.AddItemAsync(item))
        ' Page 2 of 2 a page: the third and fourth records.
        Assert.Equal({"EQ-2001", "EQ-3001"}, (Await center.GetItemsAsync(2, 2)).Select(Function(e) e.EqID))

        item.Name = "自动点胶机"
        Assert.True(Await center.UpdateItemAsync(item))
        ' The updated name appears in the same page, as its last record.
        Assert.Equal("自动点胶机", (Await center.GetItemsAsync(2, 2)).Last().Name)

        ' Deleting by EqID succeeds once. A second delete of the now-missing record returns False.
        Assert.True(Await center.DeleteItemAsync("EQ-3001"))
        Assert.False(Await center.DeleteItemAsync("EQ-3001"))
        ' With the fourth record gone, page 2 holds only the third.
        Assert.Single(Await center.GetItemsAsync(2, 2))

        ' The photo goes into the temporary folder created for this test instance.
        Dim photo = Path.Combine(DataDir, "photo.jpg")
        File.WriteAllBytes(photo, {&HFF, &HD8, &HFF, &HD9})
        ' The query carries the check item, status and description, plus the HMAC of the current
        ' session, sent to the server address that AppHost assigned.
        Dim url = $"http://{UserLoginInfo.ServerIP}/handler/uploadHandler.ashx?opt=check&eqId=C-0003&status=PASS&DESC=ok&HMAC={UserLoginInfo.HMAC}"
        Assert.Equal("PASS", (Await EqListCenter.UploadFileAsync(url, photo)).result)
        ' A passing upload for check item C-0003 is expected to mark EQ-1002's single check entry
        ' as checked.
        Assert.Equal("已点检", (Await UserLoginInfo.eqCheckService.getEqCheckList("EQ-1002")).Single().Status)
    End Function

    <Fact>
    Public Async Function AnUploadOfAnUnknownItemFails() As Task
        Dim photo = Path.Combine(DataDir, "photo.jpg")
        File.WriteAllBytes(photo, {&HFF, &HD8, &HFF, &HD9})

        ' An unknown check item goes through the detail view model's save path.
        Dim callback = Await New EqCheckDetailViewModel(New EqCheckData With {.GuidID = "C-9999"}).PhotoSaveCommand("C-9999", photo, "PASS", "备注")

        ' The failure comes back in the callback, and its description names the item.
        Assert.Equal("FAIL", callback.result)
        Assert.Contains("C-9999", callback.desc)
    End Function

    <Fact>
    Public Sub Job14_SettingsDefaultsExitAndSigning()
        ' Init, as the start calls it, set the defaults and kept the address it found.
        Assert.Equal(8899, UserLoginInfo.MqttServerPort)
        Assert.False(UserLoginInfo.IsGetLocation)
        Dim address = UserLoginInfo.ServerIP
        ' Calling Init again with the stored preferences must keep the address AppHost set.
        UserLoginInfo.Init(UserLoginInfo.UserPreferences)
        Assert.Equal(address, UserLoginInfo.ServerIP)

        UserLoginInfo.UserName = "zhangsan"
        UserLoginInfo.UserPwd = "secret"
        UserLoginInfo.UserID = "U1001"
        UserLoginInfo.LoginID = "L42"
        UserLoginInfo.IsLogin = True
        ' The HMAC is lowercase hex MD5 of Key, then LoginID, UserID and the machine name, in that
        ' order.
        Dim expected = Convert.ToHexString(MD5.HashData(Text.Encoding.UTF8.GetBytes(UserLoginInfo.Key & "L42U1001" & Environment.MachineName))).ToLower()
        Assert.Equal(expected, UserLoginInfo.HMAC)
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", CommonClass.GetMd5("abc"))

        ' Exit clears name, password and LoginID but keeps UserID.
        UserLoginInfo.Exit()
        Assert.Equal({"", "", "", "U1001"}, {UserLoginInfo.UserName, UserLoginInfo.UserPwd, UserLoginInfo.LoginID, UserLoginInfo.UserID})
        Assert.False(UserLoginInfo.IsLogin)

        Dim cipher = New Simple3Des("to").EncryptData("zs123456")
        Assert.NotEqual("zs123456", cipher)
        ' The same key string gives the same key and IV, so a second instance can decrypt. A
        ' different key string is expected to throw.
        Assert.Equal("zs123456", New Simple3Des("to").DecryptData(cipher))
        Assert.ThrowsAny(Of CryptographicException)(Function() New Simple3Des("other").DecryptData(cipher))
    End Sub

End Class
