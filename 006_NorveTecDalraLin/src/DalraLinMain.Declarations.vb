' Holds the form's fields for an audio engine, library monitor, podcast manager, event manager and
' two menu items, all declared WithEvents so that any Handles clauses follow whichever instance is
' assigned.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports OpenNETCF.IO
Imports OpenNETCF.Windows.Forms
Imports OpenNETCF.WindowsCE.VirtualKey
Imports NorveTec.DalraLin.Library
Imports NorveTec.DalraLin.Tagging
Imports MP3 = NorveTec.DalraLin.Tagging.MP3
Imports Vorbis = NorveTec.DalraLin.Tagging.Vorbis
Imports NorveTec.DalraLin.Strings
Imports NorveTec.DalraLin.Tools.File
Imports NorveTec.DalraLin.RuntimeConfig

Partial Public Class DalraLinMain : Inherits System.Windows.Forms.Form    

#Region "SELF DECLARED EVENTS / CONTROLS"

#Region "CONTROLS"
#End Region

#Region "EVENT DECLARATIONS"

#End Region

#End Region

#Region "VARIABLES"

#Region "Static"
#End Region

#Region "Dynamic"

''' <summary>
''' With WithEvents, assigning a new instance moves Handles-bound handlers to it, and assigning
''' Nothing detaches them.
''' </summary>
Private WithEvents _AudioEngine As AudioEngine
Private WithEvents _libraryMonitor As Monitor
Private WithEvents _pcm As PodcastManager
Private WithEvents _em As EventManager

''' <summary>
''' Fields rather than locals, so these menu items can raise events to Handles clauses.
''' </summary>
Private WithEvents _menuItemControlPlay As MenuItem
Private WithEvents _menuItemControlPause As MenuItem

#End Region

#End Region

#Region "DESIGNER CODE"

#Region "Controls"

#End Region

#End Region

End Class
