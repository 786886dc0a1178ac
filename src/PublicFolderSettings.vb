''' <summary>
''' Serializable holder for a folder path and a flag for whether its subfolders are included. Path
''' starts as Nothing and SubFolders starts as False.
''' </summary>
<Serializable()> _
Public Class PublicFolderSettings

	Private _path As String
	Private _subFolders As Boolean = False

       Public Property Path() As String
           Get
               Return _path
           End Get
           Set(ByVal value As String)
               _path = value
           End Set
       End Property


       Public Property SubFolders() As Boolean
           Get
               Return _subFolders
           End Get
           Set(ByVal value As Boolean)
               _subFolders = value
           End Set
       End Property

   End Class
