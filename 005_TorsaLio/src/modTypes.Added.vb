' Members of modTypes that its callers use and no file declared: the lock flags of
' GdPictureBitmapManager.BitmapLockBits under the names the template recogniser uses (the values
' of System.Drawing.Imaging.ImageLockMode).
Partial Friend Module modTypes
    Friend Enum GdPixelMap
        GdPixelMapRead = System.Drawing.Imaging.ImageLockMode.ReadOnly
        GdPixelMapWrite = System.Drawing.Imaging.ImageLockMode.WriteOnly
        GdPixelMapReadWrite = System.Drawing.Imaging.ImageLockMode.ReadWrite
        GdPixelMapUserInputBuf = System.Drawing.Imaging.ImageLockMode.UserInputBuffer
    End Enum
End Module
