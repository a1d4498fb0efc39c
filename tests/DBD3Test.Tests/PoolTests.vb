Imports Xunit

Public Class PoolTests
    <Fact>
    Public Sub PoolSequenceThroughTheFormsButtons()
        Using driver As New FormDriver(Function() New DBD3Test.Form2)
            ' Each call reads the notification box afresh, searching nested controls too, so each
            ' assert sees the text left by the latest click.
            Dim status = Function() driver.Read(Function(f) f.Controls.Find("notificationTextBox", True)(0).Text)
            ' Before the pool is made, nothing opens or is released.
            driver.Click("openPoolButton")
            Assert.Equal("Pool didn't open", status())
            ' Click's result is compared with the lines that the click produced, here one line,
            ' because there is no pool yet.
            Assert.Equal({"Connection 0 NOT released"}, driver.Click("releaseConnButton"))
            driver.Click("makePoolButton")
            Assert.Equal("Pool created", status())
            driver.Click("openPoolButton")
            Assert.Equal("Connection pooling is supported", status())
            ' A second Get gives the first connection back and takes a new one.
            Assert.Equal({"Connection 0 acquired"}, driver.Click("getConnButton"))
            Assert.Equal({"Connection 0 acquired"}, driver.Click("getConnButton"))
            Assert.Equal({"Connection 0 released"}, driver.Click("releaseConnButton"))
            ' Pressed on an open pool, the open button closes it, and pressed again it reopens it,
            ' as the next asserts show.
            driver.Click("openPoolButton")
            Assert.Equal("Pool Closed", status())
            driver.Click("openPoolButton")
            Assert.Equal({"Connection 0 acquired"}, driver.Click("getConnButton"))
            ' Destroying an open pool closes it.
            driver.Click("makePoolButton")
            Assert.Equal("Pool destroyed", status())
            ' Once the pool is destroyed, both buttons show their starting captions again.
            Assert.Equal("Make Pool", driver.Read(Function(f) f.Controls.Find("makePoolButton", True)(0).Text))
            Assert.Equal("Open Pool", driver.Read(Function(f) f.Controls.Find("openPoolButton", True)(0).Text))
        End Using
    End Sub
End Class
