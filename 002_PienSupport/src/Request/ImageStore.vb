Imports System.Windows.Media.Imaging

Namespace Request
''' <summary>
''' Holds two bitmaps for binding. Both stay Nothing until they are assigned.
''' </summary>
Public Class ImageStore
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Backing fields for the two properties, read and written only through them.
    ''' </summary>
    Private _SelectDateCalendar As BitmapImage
    Private _SelectDateArrow As BitmapImage

    ''' <summary>
    ''' Plain pass-through to the backing field; the setter stores any value as given, Nothing
    ''' included.
    ''' </summary>
    Public Property SelectDateCalendar() As BitmapImage
        Get
            Return _SelectDateCalendar
        End Get
        Set(ByVal value As BitmapImage)
            _SelectDateCalendar = value
        End Set
    End Property

    Public Property SelectDateArrow() As BitmapImage
        Get
            Return _SelectDateArrow
        End Get
        Set(ByVal value As BitmapImage)
            _SelectDateArrow = value
        End Set
    End Property

#Region "INotifyPropertyChanged Members"
    ''' <summary>
    ''' Declared to satisfy INotifyPropertyChanged; neither setter raises it, so bound targets pick
    ''' up only values already assigned when they read.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
#End Region
End Class
End Namespace
