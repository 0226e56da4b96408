' The lock flag of GdPictureBitmapManager.BitmapLockBits under the name the template recogniser
' uses (a value of System.Drawing.Imaging.ImageLockMode). The recogniser reads into its own pinned
' array, so its read lock is a read into the caller's buffer.
Partial Friend Module modTypes
    Friend Enum GdPixelMap
        GdPixelMapRead = System.Drawing.Imaging.ImageLockMode.ReadOnly Or System.Drawing.Imaging.ImageLockMode.UserInputBuffer
    End Enum
End Module
