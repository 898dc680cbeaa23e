''' <summary>
''' Every ResourceWrapper instance returns the same shared MainPage resources object.
''' </summary>
Public Class ResourceWrapper
   Private Shared _MainPage As New SilverlightApp.Resources.MainPage

   Public ReadOnly Property MainPage() As SilverlightApp.Resources.MainPage
      Get
         Return _MainPage
      End Get
   End Property
End Class
