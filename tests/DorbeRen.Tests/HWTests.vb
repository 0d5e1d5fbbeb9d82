Imports System.Collections.Generic
Imports System.Linq
Imports DorbeRen

' HW root: device enumeration, package file round trip, test control, with the soar stand-in.
<Collection("HW")>
Public Class HWTests

  <Fact>
  Public Sub NewHwEnumeratesCardAndOpensIt()
    Dim hw As New HW()
    ' Device 0 is a "NODEVICE" entry. The card at index 1 is made the active device.
    Assert.Equal(2, hw.Devices.Count)
    Assert.Equal("NODEVICE", hw.Devices(0).Serial)
    Assert.Same(hw.Devices(1), hw.ActiveDevice)
    Assert.Equal("80507001", hw.ActiveDevice.Serial)
    Assert.True(hw.ActiveDevice.A429RxChannelCount > 0)
    Assert.Equal(0, hw.ActiveDevice.Open())
    Assert.Equal(DEVICE.DEVICE_STATUS.OPEN, hw.ActiveDevice.Status)
    ' A second Open returns 1 and a second Close returns 2, while each status stays as it was.
    Assert.Equal(1, hw.ActiveDevice.Open())
    Assert.Equal(0, hw.ActiveDevice.Close())
    Assert.Equal(DEVICE.DEVICE_STATUS.CLOSED, hw.ActiveDevice.Status)
    Assert.Equal(2, hw.ActiveDevice.Close())
  End Sub

  <Fact>
  Public Sub PackageSaveCloseOpenRoundTrip()
    ' The local name path hides IO.Path, so IO.Path is written out in full.
    Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "hwpkg_" & Guid.NewGuid().ToString("N") & ".xml")
    Dim hw As New HW()
    Dim p As Package = hw.Package
    Try
      p.[New]("Pkg1")
      p.Author = "Ann" : p.Company = "Co" : p.Project = "Prj" : p.Description = "Desc" : p.Notes = "Some notes"
      ' Save with no name fails until a file has been saved or opened. After Close it fails again,
      ' and after Open it goes to FileName.
      Assert.Equal(CInt(Package.PACKAGE_ERROR.FILENAME_NOT_SPECIFIED), p.Save())
      Assert.Equal(0, p.Save(path))
      ' HasChanges is false right after Save or Open and becomes true once a property changes.
      Assert.False(p.HasChanges(""))
      p.Notes = "changed"
      Assert.True(p.HasChanges(""))
      Assert.Equal(0, p.Close())
      Assert.Equal("", p.Name)
      Assert.Equal(CInt(Package.PACKAGE_ERROR.FILENAME_NOT_SPECIFIED), p.Save())
      Assert.Equal(0, p.Open(path))
      Assert.Equal("Pkg1", p.Name)
      Assert.Equal("Ann", p.Author)
      Assert.Equal("Co", p.Company)
      Assert.Equal("Prj", p.Project)
      Assert.Equal("Desc", p.Description)
      Assert.Equal("Some notes", p.Notes)
      Assert.Equal(path, p.FileName)
      Assert.False(p.HasChanges(""))
      ' Save with no name goes to the file opened
      Assert.Equal(0, p.Save())
    Finally
      IO.File.Delete(path)
    End Try
  End Sub

  <Fact>
  Public Sub StartStopTestStatesAndEvents()
    Dim hw As New HW()
    Dim ev As New List(Of ACTION_EVENT)
    AddHandler hw.TestAction, Sub(a As ACTION_EVENT) ev.Add(a)
    hw.ActiveDevice.Open()
    Try
      Assert.Equal(0, hw.StartTest())
      Assert.Equal(HW_STATE.TEST_RUNNING, hw.State)
      ' StartTest returns -1 while a test runs. StopTest and DisconnectTest do the same while
      ' idle.
      Assert.Equal(-1, hw.StartTest())
      ' asked only while idle
      Assert.False(hw.TestRunStatus())
      Assert.Equal(0, hw.StopTest())
      Assert.Equal(HW_STATE.IDLE, hw.State)
      Assert.Equal({ACTION_EVENT.STARTED, ACTION_EVENT.STOPPED}, ev.ToArray())
      Assert.Equal(-1, hw.StopTest())
      Assert.Equal(-1, hw.DisconnectTest())
      Assert.False(hw.TestRunStatus())
      ' nothing runs on the card: reconnect succeeds and stays idle
      Assert.Equal(0, hw.ReconnectTest())
      Assert.Equal(HW_STATE.IDLE, hw.State)
      Assert.Equal(2, ev.Count)
    Finally
      hw.StopTest(True)
      hw.ActiveDevice.Close()
    End Try
  End Sub

  <Fact>
  Public Sub DisconnectLeavesCardRunningAndReconnectResumes()
    Dim hw As New HW()
    Dim ev As New List(Of ACTION_EVENT)
    AddHandler hw.TestAction, Sub(a As ACTION_EVENT) ev.Add(a)
    hw.ActiveDevice.Open()
    Try
      Assert.Equal(0, hw.StartTest())
      ' Disconnect raises STOPPED and goes idle, while TestRunStatus still sees the card running.
      ' Reconnect then raises STARTED again.
      Assert.Equal(0, hw.DisconnectTest())
      Assert.Equal(HW_STATE.IDLE, hw.State)
      Assert.True(hw.TestRunStatus())
      Assert.Equal(0, hw.ReconnectTest())
      Assert.Equal(HW_STATE.TEST_RUNNING, hw.State)
      Assert.Equal({ACTION_EVENT.STARTED, ACTION_EVENT.STOPPED, ACTION_EVENT.STARTED}, ev.ToArray())
      ' reconnect does nothing unless idle
      Assert.Equal(0, hw.ReconnectTest())
      Assert.Equal(3, ev.Count)
    Finally
      hw.StopTest(True)
      hw.ActiveDevice.Close()
    End Try
  End Sub

  <Fact>
  Public Sub DriverErrorsLeaveStateIdle()
    Dim hw As New HW()
    Dim ev As New List(Of ACTION_EVENT)
    AddHandler hw.TestAction, Sub(a As ACTION_EVENT) ev.Add(a)
    ' the caller has not opened the device: the driver refuses the handle
    Assert.Equal(&H80000004, hw.StartTest())
    Assert.Equal(HW_STATE.IDLE, hw.State)
    Assert.Equal(&H80000004, hw.ReconnectTest())
    Assert.Empty(ev)
    ' a forced stop returns to idle even when the driver fails
    hw.ActiveDevice.Open()
    Assert.Equal(0, hw.StartTest())
    hw.ActiveDevice.Close()
    ' Without a forced stop, a driver failure leaves TEST_RUNNING and raises no event.
    ' StopTest(True) returns the driver code but still goes idle and raises STOPPED.
    Assert.Equal(&H80000004, hw.StopTest())
    Assert.Equal(HW_STATE.TEST_RUNNING, hw.State)
    Assert.Equal(&H80000004, hw.DisconnectTest())
    Assert.Equal(HW_STATE.TEST_RUNNING, hw.State)
    Assert.Equal(&H80000004, hw.StopTest(True))
    Assert.Equal(HW_STATE.IDLE, hw.State)
    Assert.Equal({ACTION_EVENT.STARTED, ACTION_EVENT.STOPPED}, ev.ToArray())
  End Sub

  <Fact>
  Public Sub HardwareErrorOnRefreshStopsTest()
    Dim hw As New HW()
    Dim err As String = Nothing
    AddHandler hw.HardwareError, Sub(e As String) err = e
    hw.A429_RxChannels.Add("RX0", True)
    hw.ActiveDevice.Open()
    Assert.Equal(0, hw.StartTest())
    ' the handle dies under a running test
    hw.ActiveDevice.Close()
    ' Refresh with the handle closed under a running test raises HardwareError with the code as
    ' hex text, stores the same text in LastErrorText and returns to idle.
    hw.Refresh()
    Assert.Equal("80000004", err)
    Assert.Equal("80000004", hw.LastErrorText)
    Assert.Equal(HW_STATE.IDLE, hw.State)
  End Sub

End Class
