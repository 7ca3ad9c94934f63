Imports DevComponents.Editors
Imports DevComponents.Editors.DateTimeAdv
Imports DevComponents.Instrumentation
Imports DevComponents.DotNetBar.Layout
Imports BrivoVik.WinFormsControls.Controls
Imports BrivoVik.WinFormsControls.TrackMaps.BaseTrackMap

Partial Class FullTrackMap2
   Inherits BaseTrackMapControl
   Implements BrivoVik.Core.IReportJsonChartProvider

   Friend WithEvents rbn_ContourLabels As DevComponents.DotNetBar.RibbonBar

   Friend WithEvents rbn_VirtualCar As DevComponents.DotNetBar.RibbonBar

   Public WithEvents con_FullTrackMapOptions As DevComponents.DotNetBar.ItemContainer

   Public WithEvents ItemContainer11 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents itemContainer20 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents ItemContainer15 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents chb_SectorLabels As DevComponents.DotNetBar.CheckBoxItem

   Public WithEvents ItemContainer16 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents chb_CornerLabels As DevComponents.DotNetBar.CheckBoxItem

   Public WithEvents con_FullTrackMapOptions2 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents ItemContainer17 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents chb_ShowMarshalSectors As DevComponents.DotNetBar.CheckBoxItem

   Public WithEvents ItemContainer18 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents chb_ShowMarshalSectorLabels As DevComponents.DotNetBar.CheckBoxItem

   Public WithEvents itemContainer10 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents chb_ShowSlowZoneSectors As DevComponents.DotNetBar.CheckBoxItem

   Public WithEvents itemContainer19 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents chb_ShowSlowZoneSectorLabels As DevComponents.DotNetBar.CheckBoxItem

   Friend WithEvents rbn_RotationAndScaling As DevComponents.DotNetBar.RibbonBar

   Public WithEvents ItemContainer33 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents ItemContainer44 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents sli_TrackRotation As DevComponents.DotNetBar.SliderItem

   Public WithEvents ItemContainer9 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents sli_XScale As DevComponents.DotNetBar.SliderItem

   Public WithEvents ItemContainer21 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents sli_YScale As DevComponents.DotNetBar.SliderItem

   Public WithEvents ItemContainer23 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents btn_ResetTrackAppearance As DevComponents.DotNetBar.ButtonItem

   Friend WithEvents ItemContainer24 As DevComponents.DotNetBar.ItemContainer

   Friend WithEvents sli_CarScaling As DevComponents.DotNetBar.SliderItem

   Friend WithEvents sli_RefCarScaling As DevComponents.DotNetBar.SliderItem

   Friend WithEvents sli_ArrowSize As DevComponents.DotNetBar.SliderItem

   Friend WithEvents sli_CornerScaling As DevComponents.DotNetBar.SliderItem

   Friend WithEvents sli_SectorLabelSize As DevComponents.DotNetBar.SliderItem

   Friend WithEvents ItemContainer25 As DevComponents.DotNetBar.ItemContainer

   Friend WithEvents chb_HighlightClass As DevComponents.DotNetBar.CheckBoxItem

   Friend WithEvents chb_ShowStoppedCars As DevComponents.DotNetBar.CheckBoxItem

   Friend WithEvents chb_HighlightLeaders As DevComponents.DotNetBar.CheckBoxItem

   Friend WithEvents tb_HighlightClass As DevComponents.DotNetBar.TextBoxItem

   Friend WithEvents tb_ShowExtra As DevComponents.DotNetBar.Controls.TextBoxX

   Friend WithEvents btn_ShowExtra As DevComponents.DotNetBar.ButtonX

   Friend WithEvents lbl_ShowExtra As DevComponents.DotNetBar.LabelX

   Friend WithEvents LabelItem2 As DevComponents.DotNetBar.LabelItem

   Friend WithEvents cmb_SectorColourMode As DevComponents.DotNetBar.ComboBoxItem

   Friend WithEvents LabelItem3 As DevComponents.DotNetBar.LabelItem

   Friend WithEvents ItemContainer27 As DevComponents.DotNetBar.ItemContainer

   Public WithEvents chb_ShowHeatMapValues As DevComponents.DotNetBar.CheckBoxItem

   Friend WithEvents ItemContainer26 As DevComponents.DotNetBar.ItemContainer

   Friend WithEvents ItemContainer28 As DevComponents.DotNetBar.ItemContainer
End Class
