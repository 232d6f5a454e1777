Public Class DrivesTests

    <Fact>
    Public Sub G11_DriveInformationForThisMachinesDrive()
        Dim tmp = IO.Path.GetTempPath(), drive = IO.DriveInfo.GetDrives()(Drives.FindDriveIndex(tmp))
        Assert.StartsWith(drive.Name, tmp)
        Assert.True(Drives.OneDriveInfo(tmp))
        Assert.Equal(drive.DriveType, Drives.DRW.DriveType)
        Assert.Equal((True, drive.RootDirectory.Root.Name, drive.VolumeLabel), (Drives.DRW.IsReady, Drives.DRW.RootName, Drives.DRW.DriveLabel))
        Assert.Equal(CDec(drive.TotalSize), Drives.DRW.TotalSizeB)
        Assert.Equal(Drives.DRW.TotalSizeB - Drives.DRW.FreeSizeB, Drives.DRW.UsedSizeB)
        Assert.Equal(Drives.DRW.TotalSizeB / 1024 / 1024, Drives.DRW.TotalSizeMB)
        Assert.NotEqual("", Drives.DRW.TotalSizeGBstr)
        Assert.Equal({"Unknown", "Unknown - No root dir", "Removable Drive", "Local Disk", "Network Drive", "CD Disk", "Ram Disk"}(drive.DriveType), Drives.DRW.DriveDesc)

        Assert.True(Drives.IsValidDriveLetter("c"))
        Assert.False(Drives.IsValidDriveLetter("1"))
        Assert.False(Drives.IsValidDriveLetter("cd"))
        Assert.NotNull(Drives.GetDiskDefaultIcon(drive.DriveType, drive.Name))
    End Sub

    <Fact>
    Public Sub FindDriveIndex_OfAPathOnNoDriveIsTheFirstDrive()
        Assert.Equal(0, Drives.FindDriveIndex("Q:\x"))
    End Sub

End Class
