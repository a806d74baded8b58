' Declares an empty class that has no members and holds no state.
Imports com.sap.bi.et
Imports com.sap.bi.et.wad.WADSnapShots
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.WADConst

Public Class WebStyleSheet
End Class
