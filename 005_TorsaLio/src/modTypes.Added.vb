' Members of modTypes that its callers use and no file declared: the lock flags of
' GdPictureBitmapManager.BitmapLockBits under the names the template recogniser uses (the values
' of System.Drawing.Imaging.ImageLockMode). The recogniser reads into its own pinned array, so its
' read lock is a read into the caller's buffer.
Partial Friend Module modTypes
    Friend Enum GdPixelMap
        GdPixelMapRead = System.Drawing.Imaging.ImageLockMode.ReadOnly Or System.Drawing.Imaging.ImageLockMode.UserInputBuffer
        GdPixelMapWrite = System.Drawing.Imaging.ImageLockMode.WriteOnly
        GdPixelMapReadWrite = System.Drawing.Imaging.ImageLockMode.ReadWrite
        GdPixelMapUserInputBuf = System.Drawing.Imaging.ImageLockMode.UserInputBuffer
    End Enum
End Module
