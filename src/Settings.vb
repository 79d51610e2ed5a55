Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary> Settings for the component. 
''' </summary> 
Public Class Settings
    '''  <summary>
    ''' Get/Set Allows to sets a preffix for the bookmark tag which allows to identify bookmark 
    ''' </summary> 
    Public Property BookmarkTagAdditionalAttribute As String = ""

    ''' <summary> 
    ''' Get/Set a preffix for a not controlled paragraph. During the merge process this property used to delete not under control paragraph
    ''' </summary> 
    Public Property ParagraphNotControlledPreffix As String = "7777"

    ''' <summary> 
    ''' Get/Set a preffix for a controlled paragraph.
    ''' </summary> 
    Public Property ParagraphControlledPreffix As String = "0000"

    ''' <summary> 
    ''' Get/Set a preffix paragraph clones.
    ''' </summary> 
    Public Property ParagraphControlledClonePreffix As String = "0E"

End Class
