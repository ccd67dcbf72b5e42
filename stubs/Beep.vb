' Stand-in: Microsoft.VisualBasic's Beep throws PlatformNotSupportedException on Linux. This
' module member lies in the namespace of the Storage class, so its unchanged Beep() call finds it
' first; it rings the console bell instead.
Namespace CommodityStorage.Storage
    Public Module Sound
        Public Sub Beep()
            Console.Beep()
        End Sub
    End Module
End Namespace
