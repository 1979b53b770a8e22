''' <summary>
''' Declares a public class whose regions are empty, so it has no members.
''' </summary>
Public Class Options_ClientDetailsPresenter
  

#Region " Private Properties "

#End Region

#Region " Public Properties "

#End Region

#Region " Constructors "
   
#End Region

#Region " Public Methods "

#End Region
End Class
