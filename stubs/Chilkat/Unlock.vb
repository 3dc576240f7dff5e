' Stands in for the Chilkat library's licence check (UnlockComponent): no key is made for it, so it
' always refuses, and every member behind it fails as the real one does when not unlocked.
Friend Module Unlock
    Friend Const NotUnlocked As String = "The component is not unlocked: no licence for this stand-in."
End Module
