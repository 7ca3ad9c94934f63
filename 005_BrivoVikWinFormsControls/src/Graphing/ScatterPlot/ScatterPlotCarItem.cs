/*
 * Keeps the OxyPlot series for one car on a scatter plot: a main line series with a mirrored
 * scatter series, a linear fit, a moving average and a raising average, plus the same set for each
 * driver in DriverLookup. Points come from the laps and stints that the shared data cache holds
 * for CarID, read on each access of Laps or Stints. UI update messages are checked against the
 * current X and Y axis modes, and only a change to a plotted value reaches UpdateSeries, which
 * funnels into UpdateSeriesInternal. Property changes on the series settings container rebuild the
 * points, recompute averages or resize markers. GetCarSeries hands the visible series to the plot,
 * and Dispose detaches from the settings container.
 */
using BeldeVel.Core.NETStandard.Enums;
using BeldeVel.Core.NETStandard.Extensions;
using BeldeVel.Core.NETStandard.Graphing;
using static BeldeVel.ReportGeneration.Globals;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Filtering;
using Meta.Numerics.Statistics;
using MoreLinq;
using OxyPlot;
using OxyPlot.Series;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
namespace BrivoVik.WinFormsControls.Graphing.ScatterPlot;
public partial class ScatterPlotCarItem:BaseUICar {
	/// <summary>
	/// Holds the car's data points as DataPointContainer items keyed by reference number; the other
	/// car series are derived from it or share its appearance.
	/// </summary>
	public SeriesContainer CarSeries {get;set;}
	public HHOxyLineSeries CarLinearRegressionSeries {get;set;}
	public SeriesContainer CarMovingAverageSeries {get;set;}
	public SeriesContainer CarRaisingAverageSeries {get;set;}
	/// <summary>
	/// Registered with CarSeries in the constructor and returned by GetCarSeries instead of the
	/// line series when ShowBasicGraphSeriesAsScatter is set; its MarkerSize is the source size for
	/// the line series' markers.
	/// </summary>
	public ScatterSeries CarScatterSeries {get;set;}
	/// <summary>
	/// Keyed by the DriverID from driver options messages; UpdateSeriesInternal looks up a lap's or
	/// stint's DriverName against these keys. Inactive drivers stay in the map so they can be
	/// reactivated with their series intact.
	/// </summary>
	public Dictionary<string,DriverPlotItem> DriverLookup {get;set;} = new Dictionary<string,DriverPlotItem>();
	/// <summary>
	/// Read only when the raising average sorts its points; changing it through ChangeSortDirection
	/// does not recompute anything.
	/// </summary>
	private bool _sortsAscending = true;
	/// <summary>
	/// Supplied by the getter for this CarID; the settings checks below fall back to defaults when
	/// it is not a ScatterPlotSeriesSettingsContainer.
	/// </summary>
	protected IPlotSeriesSettingsContainer _seriesSettingsContainer;
	private ScatterPlotDataType _xAxisMode;
	private ScatterPlotDataType _yAxisMode;
	private ScatterPlotUserControl _plotUserControl;
	private readonly ScatterPlotDataCache _dataCache;
	/// <summary>
	/// Each access asks the cache again; with no cache an empty new list is returned, so the
	/// message handlers then find no lap.
	/// </summary>
	public List<ScatterPlotLapItem> Laps => _dataCache?.GetLapList(CarID) ?? new List<ScatterPlotLapItem>();
	public List<ScatterPlotStintItem> Stints => _dataCache?.GetStintList(CarID) ?? new List<ScatterPlotStintItem>();
	public IPlotSeriesSettingsContainer SeriesSettingsContainer => _seriesSettingsContainer;
	/// <summary>
	/// When set, the raising average's X is the share of points used so far as a percentage rather
	/// than a count.
	/// </summary>
	private bool _xAxisIsPercent;
	/// <summary>
	/// All five series are created with YAxisKey "yAxis" so they bind to the same vertical axis.
	/// </summary>
	public ScatterPlotCarItem(string aCarID,Color aCarColour,string aCategoryID,string aTyreManufacturerID,
		eDashStyle lineStyle,
		int lineWidth,
		int markerSize,
		eMarkerStyle markerStyle,
		Color markerColor,
		ScatterPlotDataType xAxisMode,
		ScatterPlotDataType yAxisMode,
		Func<string,IPlotSeriesSettingsContainer> seriesSettingsGetter,
		bool sortsAscending,
		bool xAxisIsPercent,
		ScatterPlotDataCache dataCache,
		ScatterPlotUserControl plotUserControl)
		:base(aCarID,aCarID,aCarColour,aCategoryID,aTyreManufacturerID) {
		_sortsAscending=sortsAscending;
		_xAxisIsPercent=xAxisIsPercent;
		_dataCache=dataCache;
		CarSeries=new SeriesContainer {
			Series=new HHOxyLineSeries {
				YAxisKey="yAxis",
				Title=CarID
			}
		};
		CarLinearRegressionSeries=new HHOxyLineSeries {
			Title=CarID+" - Linear Fit",
			YAxisKey="yAxis",
			LineStyle=LineStyle.Dash
		};
		CarMovingAverageSeries=new SeriesContainer {
			Series=new HHOxyLineSeries {
				Title=CarID+" - Moving Avg",
				YAxisKey="yAxis"
			}
		};
		CarRaisingAverageSeries=new SeriesContainer {
			Series=new HHOxyLineSeries {
				Title=CarID,
				YAxisKey="yAxis"
			}
		};
		CarScatterSeries=new ScatterSeries {
			YAxisKey="yAxis",
			Title=CarID
		};
		// Links the scatter series to CarSeries so the container can keep it in line with the main
		// series.
		CarSeries.ScatterSeriesToModify.Add(CarScatterSeries);
		_xAxisMode=xAxisMode;
		_yAxisMode=yAxisMode;
		// The settings container must be assigned before UpdateCarSeriesAppearance runs, because
		// SetMainSeriesMarkerSize reads its ShowPoints flags.
		_seriesSettingsContainer=seriesSettingsGetter.Invoke(CarID);
		_seriesSettingsContainer.PropertyChanged+=OnSeriesSettingsContainer_PropertyChanged;
		// Every series starts with a null marker fill and a default colour, so this first call
		// applies every property passed to the constructor.
		UpdateCarSeriesAppearance(aCarColour,lineStyle,lineWidth,markerSize,markerStyle,markerColor);
		_plotUserControl=plotUserControl;
	}

	/// <summary>
	/// Filter, break-line, averaging and lap-removal settings rebuild every point (and the
	/// regressions); point visibility only resizes markers; moving average settings recompute those
	/// series and redraw; RASeriesVisible recomputes the raising averages without asking the
	/// control to redraw.
	/// </summary>
	protected virtual void OnSeriesSettingsContainer_PropertyChanged(object sender,PropertyChangedEventArgs e) {
		switch(e.PropertyName) {
			case nameof(ScatterPlotSeriesSettingsContainer.XDataPointFilterEnabled):
			case nameof(ScatterPlotSeriesSettingsContainer.YDataPointFilterEnabled):
			case nameof(ScatterPlotSeriesSettingsContainer.XLowerLimit):
			case nameof(ScatterPlotSeriesSettingsContainer.XUpperLimit):
			case nameof(ScatterPlotSeriesSettingsContainer.YLowerLimit):
			case nameof(ScatterPlotSeriesSettingsContainer.YUpperLimit):
			case nameof(ScatterPlotSeriesSettingsContainer.BreakLineBetweenNullPoints):
			case nameof(ScatterPlotSeriesSettingsContainer.CalculateAverage):
			case nameof(ScatterPlotSeriesSettingsContainer.RemoveInLaps):
			case nameof(ScatterPlotSeriesSettingsContainer.RemoveOutLaps):
			case nameof(ScatterPlotSeriesSettingsContainer.RemoveTLW):
				UpdateFullSeries();
				break;

			case nameof(ScatterPlotSeriesSettingsContainer.ShowPointsOnBasicGraphSeries):
			case nameof(ScatterPlotSeriesSettingsContainer.ShowPointsOnMovingAverageSeries):
			case nameof(ScatterPlotSeriesSettingsContainer.ShowPointsOnRASeries):
				SetMainSeriesMarkerSize();
				SetDriversSeriesMarkerSize();
				break;

			case nameof(ScatterPlotSeriesSettingsContainer.MovingAverageLapsBefore):
			case nameof(ScatterPlotSeriesSettingsContainer.MovingAverageVisible):
			case nameof(ScatterPlotSeriesSettingsContainer.MovingAverageLapsAfter):
				CalculateAllMovingAverages();
				_plotUserControl.RefreshGraph(false);
				break;

			case nameof(ScatterPlotSeriesSettingsContainer.RASeriesVisible):
				CalculateAllRaisingAverages();
				break;
		}
	}

	/// <summary>
	/// Compares each requested property with the current value on CarSeries and copies changed
	/// values to the related car series; returns true when anything changed. The linear fit only
	/// takes the colour, so it keeps its dashed line style.
	/// </summary>
	public virtual bool UpdateCarSeriesAppearance(Color carColor,eDashStyle lineStyle,int lineWidth,int markerSize,eMarkerStyle markerStyle,Color markerColor) {
		bool result = false;
		OxyColor clr = OxyPlotHelpers.GetOxyColor(carColor);
		if(CarSeries.Series.Color!=clr) {
			result = true;
			CarSeries.Series.Color=clr;
			CarLinearRegressionSeries.Color=clr;
			CarMovingAverageSeries.Series.Color=clr;
			CarRaisingAverageSeries.Series.Color=clr;
		}
		LineStyle line = OxyPlotHelpers.GetOxyLineStyle(lineStyle);
		if(CarSeries.Series.LineStyle!=line) {
			result = true;
			CarSeries.Series.LineStyle=line;
			CarMovingAverageSeries.Series.LineStyle=line;
			CarRaisingAverageSeries.Series.LineStyle=line;
		}
		if(CarSeries.Series.StrokeThickness!=lineWidth) {
			result = true;
			CarSeries.Series.StrokeThickness=lineWidth;
			CarMovingAverageSeries.Series.StrokeThickness=lineWidth;
			CarRaisingAverageSeries.Series.StrokeThickness=lineWidth;
		}
		// The size is stored on the scatter series and the line series' marker sizes are derived
		// from it, so a hidden-points setting keeps its 0 while the size is still recorded.
		if(CarSeries.Series.MarkerSize!=markerSize||CarScatterSeries.MarkerSize!=markerSize) {
			result = true;
			CarScatterSeries.MarkerSize=markerSize;
			SetMainSeriesMarkerSize();
		}
		MarkerType mrkrType = OxyPlotHelpers.ConvertMarkerStyle(markerStyle);
		if(CarSeries.Series.MarkerType!=mrkrType||CarScatterSeries.MarkerType!=mrkrType) {
			result = true;
			CarSeries.Series.MarkerType=mrkrType;
			CarScatterSeries.MarkerType=mrkrType;
			CarMovingAverageSeries.Series.MarkerType=mrkrType;
			CarRaisingAverageSeries.Series.MarkerType=mrkrType;
			// For marker style values of 5 and above the strokes are set from the current fills,
			// using the fills as they stand before the marker colour check below.
			if((int)markerStyle>=5) {
				CarSeries.Series.MarkerStroke=CarSeries.Series.MarkerFill;
				CarScatterSeries.MarkerStroke=CarSeries.Series.MarkerStroke;
				CarMovingAverageSeries.Series.MarkerStroke=CarScatterSeries.MarkerFill;
				CarRaisingAverageSeries.Series.MarkerStroke=CarRaisingAverageSeries.Series.MarkerFill;
			}
		}
		// When the marker fill changes, every stroke is reset from the new fills so stroke and
		// fill stay paired.
		OxyColor mrkrClr = OxyPlotHelpers.GetOxyColor(markerColor);
		if(CarSeries.Series.MarkerFill!=mrkrClr) {
			result = true;
			CarSeries.Series.MarkerFill=mrkrClr;
			CarScatterSeries.MarkerFill=mrkrClr;
			CarMovingAverageSeries.Series.MarkerFill=mrkrClr;
			CarRaisingAverageSeries.Series.MarkerFill=mrkrClr;
			CarSeries.Series.MarkerStroke=CarSeries.Series.MarkerFill;
			CarScatterSeries.MarkerStroke=CarSeries.Series.MarkerStroke;
			CarMovingAverageSeries.Series.MarkerStroke=CarScatterSeries.MarkerFill;
			CarRaisingAverageSeries.Series.MarkerStroke=CarRaisingAverageSeries.Series.MarkerFill;
		}
		return result;
	}
	/// <summary>
	/// Works only on active drivers and takes each driver's size from its own scatter series. When
	/// the settings container is not a ScatterPlotSeriesSettingsContainer all three sizes become 0,
	/// unlike SetMainSeriesMarkerSize, which then shows points.
	/// </summary>
	protected void SetDriversSeriesMarkerSize() {
		foreach(KeyValuePair<string,DriverPlotItem> plotItem in DriverLookup.Where(item => item.Value.IsActive)) {
			double size = plotItem.Value.ScatterSeries.MarkerSize;
			double mainSize = 0;
			double maSize = 0;
			double raSize = 0;
			if(_seriesSettingsContainer is ScatterPlotSeriesSettingsContainer ss) {
				mainSize=ss.ShowPointsOnBasicGraphSeries ? size : 0;
				maSize=ss.ShowPointsOnMovingAverageSeries ? size : 0;
				raSize=ss.ShowPointsOnRASeries ? size : 0;
			}
			plotItem.Value.Series.Series.MarkerSize=mainSize;
			plotItem.Value.MovingAverageSeries.Series.MarkerSize=maSize;
			plotItem.Value.RaisingAverageSeries.Series.MarkerSize=raSize;
		}
	}
	/// <summary>
	/// A size of 0 hides the markers of a line series without touching the scatter series. Example:
	/// scatter size 4 with ShowPointsOnMovingAverageSeries false gives main 4, moving average 0,
	/// raising average 4.
	/// </summary>
	protected virtual void SetMainSeriesMarkerSize() {
		double size = CarScatterSeries.MarkerSize;
		bool showPointsMain = true;
		bool showPointsMa = true;
		bool showPointsRa = true;
		if(_seriesSettingsContainer is ScatterPlotSeriesSettingsContainer ss) {
			showPointsMain=ss.ShowPointsOnBasicGraphSeries;
			showPointsMa=ss.ShowPointsOnMovingAverageSeries;
			showPointsRa=ss.ShowPointsOnRASeries;
		}
		if(showPointsMain) {
			CarSeries.Series.MarkerSize=size;
		} else {
			CarSeries.Series.MarkerSize=0;
		}
		if(showPointsMa) {
			CarMovingAverageSeries.Series.MarkerSize=size;
		} else {
			CarMovingAverageSeries.Series.MarkerSize=0;
		}
		if(showPointsRa) {
			CarRaisingAverageSeries.Series.MarkerSize=size;
		} else {
			CarRaisingAverageSeries.Series.MarkerSize=0;
		}
	}
	public void UpdateAxesModes(ScatterPlotDataType xAxisMode,ScatterPlotDataType yAxisMode) {
		UpdateAxesModes(xAxisMode,yAxisMode,true);
	}
	/// <summary>
	/// Stores the new modes and rebuilds every point from the cache, since each point's values
	/// depend on which properties the axes read.
	/// </summary>
	public void UpdateAxesModes(ScatterPlotDataType xAxisMode,ScatterPlotDataType yAxisMode,bool calculateRegressions) {
		_xAxisMode=xAxisMode;
		_yAxisMode=yAxisMode;
		UpdateFullSeries(calculateRegressions);
	}
	/// <summary>
	/// Returns the handled flag, -1 when the whole series must be redrawn or the lap number when
	/// only that point changed, and the driver name of the lap.
	/// </summary>
	public virtual MessageProcessingResult HandleLapUIUpdateMessage(LapUIUpdateMessage lapMessage,bool allowRefresh) {
		// Only the message's driver is marked as in the car; inactive drivers keep the false set
		// when they were deactivated.
		foreach(KeyValuePair<string,DriverPlotItem> plotItem in DriverLookup.Where(item => item.Value.IsActive)) {
			plotItem.Value.IsInCar=plotItem.Key==lapMessage.DriverName;
		}
		ScatterPlotLapItem lap = GetLap(lapMessage.LapID,lapMessage.LapNumber,lapMessage.StintID);
		if(allowRefresh) {
			if(IsFullLapGraph()) {
				// Redraws only when both axes are lap based and at least one of them reads a lap
				// data source.
				if(_xAxisMode?.ScatterPlotDataSource==eScatterPlotDataSource.Lap||_yAxisMode?.ScatterPlotDataSource==eScatterPlotDataSource.Lap) {
					// An out lap is passed as insertNullValue, so it breaks the line before its
					// point when BreakLineBetweenNullPoints is set.
					bool isFullUpdate = UpdateSeries(lap,lap,true,addNullValue: false,lapMessage.IsOutLap);
					return new MessageProcessingResult(true,isFullUpdate ? -1 : lap.LapNumber,lap.DriverName);
				}
			}
		}
		return new MessageProcessingResult(false,-1,null);
	}

	/// <summary>
	/// Returns false when no lap with the message's lap number is held; otherwise a validation
	/// change can move a lap in or out of the filters, so the whole series is rebuilt.
	/// </summary>
	public virtual bool HandleLapValidationUIUpdateMessage(LapValidationUIUpdateMessage lapMessage,bool allowRefresh) {
		if(Laps.FirstOrDefault(x => x.LapNumber==lapMessage.LapNumber)==null) {
			return false;
		}
		if(allowRefresh) {
			if(IsFullLapGraph()) {
				if(_xAxisMode?.ScatterPlotDataSource==eScatterPlotDataSource.Lap||_yAxisMode?.ScatterPlotDataSource==eScatterPlotDataSource.Lap) {
					UpdateFullSeries();
					return true;
				}
			}
		}
		return false;
	}

	public virtual MessageProcessingResult HandleLapNumericTagUIUpdateMessage(LapNumericTagUIUpdateMessage message,
		bool allowRefresh) {
		ScatterPlotLapItem lap = Laps.FirstOrDefault(x => x.LapId==message.LapID);
		if(lap==null) {
			return new MessageProcessingResult(false,-1,null);
		}
		if(allowRefresh) {
			if(IsFullLapGraph()) {
				// Reacts only when an axis reads lap tags and its Id equals the message's tag type
				// ID as a string.
				if((_xAxisMode?.ScatterPlotDataSource==eScatterPlotDataSource.LapTag&&message.TagTypeID.ToString()==_xAxisMode.Id)
					||(_yAxisMode?.ScatterPlotDataSource==eScatterPlotDataSource.LapTag&&message.TagTypeID.ToString()==_yAxisMode.Id)) {
					bool isFullUpdate = UpdateSeries(lap,true,false,false,allowRefresh);
					return new MessageProcessingResult(true,isFullUpdate ? -1 : lap.ReferenceValue,lap.DriverName);
				}
			}
		}
		return new MessageProcessingResult(false,-1,null);
	}
	public MessageProcessingResult HandleStintUIUpdateMessage(StintUIUpdateMessage stintUIUpdateMessage,bool allowRefresh) {
		// The message's stint number plus one is matched against the items' StintNumber.
		ScatterPlotStintItem stint = GetStint(stintUIUpdateMessage.StintNumber+1);
		if(allowRefresh) {
			if(IsFullStintGraph()) {
				UpdateSeries(stint,true);
				return new MessageProcessingResult(true,stint.StintNumber,stint.DriverName);
			}
			// In mixed graphs each lap of the stint is re-plotted; the first lap adds a break so
			// the stint's line does not join the previous stint.
			if(IsStintVsLap()||IsLapVsStint()) {
				bool firstLap = true;
				foreach(ScatterPlotLapItem lap in Laps.Where(x => x.StintId==stintUIUpdateMessage.StintID)) {
					if(IsStintVsLap()) {
						// The two-provider overloads take the Y provider first: here the stint
						// feeds Y and the lap feeds X.
						UpdateSeries(stint,lap,true,firstLap,false);
					} else {
						UpdateSeries(lap,stint,true,firstLap,false);
					}
					firstLap=false;
				}
				return new MessageProcessingResult(true,-1,null);
			}
		}
		return new MessageProcessingResult(false,-1,null);
	}
	public virtual MessageProcessingResult HandleSectorUIUpdateMessage(SectorUIUpdateMessage sectorMessage,bool allowRefresh) {
		foreach(KeyValuePair<string,DriverPlotItem> plotItem in DriverLookup.Where(item => item.Value.IsActive)) {
			plotItem.Value.IsInCar=plotItem.Key==sectorMessage.DriverName;
		}
		ScatterPlotLapItem lap = GetLap(sectorMessage.LapID,sectorMessage.LapNumber,sectorMessage.StintID);
		// Sector values are matched by axis name; a sector named "S1" matches an axis called "S1
		// Time".
		string paramName = sectorMessage.SectorName+" Time";
		if(allowRefresh) {
			if(IsFullLapGraph()) {
				if(_xAxisMode?.Name==paramName||_yAxisMode?.Name==paramName) {
					bool isFullUpdate = UpdateSeries(lap,true);
					return new MessageProcessingResult(true,isFullUpdate ? -1 : sectorMessage.LapNumber,lap.DriverName);
				}
			}
		}
		return new MessageProcessingResult(false,-1,null);
	}
	/// <summary>
	/// True only when both axis modes exist and are lap based; a null mode on either axis gives
	/// false, as in the three checks below.
	/// </summary>
	private bool IsFullLapGraph() {
		if(_xAxisMode?.IsLap() ?? false) {
			return _yAxisMode?.IsLap() ?? false;
		}
		return false;
	}

	private bool IsFullStintGraph() {
		if(_xAxisMode?.IsStint() ?? false) {
			return _yAxisMode?.IsStint() ?? false;
		}
		return false;
	}
	private bool IsStintVsLap() {
		if(_xAxisMode?.IsLap() ?? false) {
			return _yAxisMode?.IsStint() ?? false;
		}
		return false;
	}
	private bool IsLapVsStint() {
		if(_xAxisMode?.IsStint() ?? false) {
			return _yAxisMode?.IsLap() ?? false;
		}
		return false;
	}
	public MessageProcessingResult HandleSpeedTrapUIUpdateMessage(SpeedTrapUIUpdateMessage speedTrapMessage,bool allowRefresh) {
		ScatterPlotLapItem lap = GetLap(speedTrapMessage.LapID,speedTrapMessage.LapNumber,speedTrapMessage.StintID);
		// Speed trap values are matched by axis name, built as the trap name followed by " Top
		// Speed".
		string paramName = speedTrapMessage.TrapName+" Top Speed";
		if(allowRefresh) {
			if(IsFullLapGraph()) {
				if(_xAxisMode?.Name==paramName||_yAxisMode?.Name==paramName) {
					bool isFullUpdate = UpdateSeries(lap,true);
					return new MessageProcessingResult(true,isFullUpdate ? -1 : speedTrapMessage.LapNumber,lap.DriverName);
				}
			}
		}
		return new MessageProcessingResult(false,-1,null);
	}
	public MessageProcessingResult HandlePositionUIUpdateMessage(PositionUIUpdateMessage positionMessage,bool allowRefresh) {
		if(!Laps.Any()) {
			return new MessageProcessingResult(false,-1,null);
		}
		// A position message carries no lap, so the last lap in the list receives the value.
		ScatterPlotLapItem lap = Laps.Last();
		string paramName = "Position";
		if(positionMessage.PosType!=PositionUIUpdateMessage.PositionType.Overall) {
			paramName="Class Position";
		}
		if(allowRefresh) {
			if(IsFullLapGraph()) {
				if(_xAxisMode?.Name==paramName||_yAxisMode?.Name==paramName) {
					bool isFullUpdate = UpdateSeries(lap,true);
					return new MessageProcessingResult(true,isFullUpdate ? -1 : lap.ReferenceValue,lap.DriverName);
				}
			}
		}
		return new MessageProcessingResult(false,-1,null);
	}

	public MessageProcessingResult HandleGapUIUpdateMessage(GapUIUpdateMessage gapUIUpdateMessage,bool allowRefresh) {
		// Only behind-leader gaps with a valid value are plotted; other gap messages are ignored.
		if(gapUIUpdateMessage.GapUpdateType!=eGapUpdateType.BehindLeader || !gapUIUpdateMessage.Gap.IsValid()) {
			return new MessageProcessingResult(false,-1,null);
		}
		ScatterPlotLapItem lap = GetLap(gapUIUpdateMessage.LapID,gapUIUpdateMessage.LapNumber,gapUIUpdateMessage.StintID);
		// "Gap To Leader" for the overall gap, "Gap To Class Leader" otherwise, matched against
		// the axis names.
		string paramName = "Gap To Leader";
		if(gapUIUpdateMessage.GapType!=GapUIUpdateMessage.PositionType.Overall) {
			paramName="Gap To Class Leader";
		}
		if(allowRefresh) {
			if(IsFullLapGraph()) {
				if(_xAxisMode?.Name==paramName||_yAxisMode?.Name==paramName) {
					bool isFullUpdate = UpdateSeries(lap,true);
					return new MessageProcessingResult(true,isFullUpdate ? -1 : lap.ReferenceValue,lap.DriverName);
				}
			}
		}
		return new MessageProcessingResult(false,-1,null);
	}
	/// <summary>
	/// Matches on the lap ID alone; lapNumber and stintId are not used here.
	/// </summary>
	protected virtual ScatterPlotLapItem GetLap(Guid lapId,int lapNumber,Guid stintId) {
		return Laps.FirstOrDefault(x => x.LapId==lapId);
	}
	protected virtual ScatterPlotStintItem GetStint(int stintNumber) {
		return Stints.FirstOrDefault(x => x.StintNumber==stintNumber);
	}
	/// <summary>
	/// Returns true when an active driver's series were created or any title, colour, line or
	/// marker property changed. A new driver always returns true, because its series start without
	/// a title.
	/// </summary>
	public bool HandleDriverOptionsUIUpdateMessage(DriverOptionsUIUpdateMessage driverMessage) {
		// Deactivation keeps the driver's series and points; it only hides them from GetCarSeries
		// and stops averages and regressions being computed for them.
		if(!driverMessage.IsActiveDriver) {
			if(DriverLookup.ContainsKey(driverMessage.DriverID)) {
				DriverPlotItem item = DriverLookup[driverMessage.DriverID];
				item.IsActive=false;
				item.IsInCar=false;
			}
			return false;
		} else {
			SeriesContainer newSeries;
			HHOxyLineSeries newRegression;
			SeriesContainer newMaSeries;
			SeriesContainer newRaSeries;
			ScatterSeries newScatter;

			// A returning driver reuses its series, so points plotted earlier are kept.
			if(DriverLookup.ContainsKey(driverMessage.DriverID)) {
				DriverPlotItem item = DriverLookup[driverMessage.DriverID];
				item.IsActive=true;
				item.Categorisation=driverMessage.DriverCategorisation;
				newSeries=item.Series;
				newRegression=item.LinearRegressionSeries;
				newMaSeries=item.MovingAverageSeries;
				newRaSeries=item.RaisingAverageSeries;
				newScatter=item.ScatterSeries;
			} else {
				newSeries=new SeriesContainer {
					Series=new HHOxyLineSeries {
						YAxisKey="yAxis"
					}
				};
				newMaSeries=new SeriesContainer {
					Series=new HHOxyLineSeries {
						YAxisKey="yAxis"
					}
				};
				newRaSeries=new SeriesContainer {
					Series=new HHOxyLineSeries {
						YAxisKey="yAxis"
					}
				};
				newRegression=new HHOxyLineSeries {
					YAxisKey="yAxis",
					LineStyle=LineStyle.Dash,
					StrokeThickness=1
				};
				newScatter=new ScatterSeries {
					YAxisKey="yAxis"
				};
				newSeries.ScatterSeriesToModify.Add(newScatter);
				DriverLookup[driverMessage.DriverID]=new DriverPlotItem(driverMessage.DriverID,driverMessage.DriverCategorisation,newSeries,newRegression,newMaSeries,newRaSeries,newScatter);
			}
			bool reassignItems = false;
			OxyColor clr = OxyPlotHelpers.GetOxyColor(driverMessage.DriverColour);
			// Titles combine the message's item ID and report name; only the fit and moving
			// average titles get a suffix, so the main, scatter and raising average series share
			// one title.
			string seriesTitle = driverMessage.ItemID+" - "+driverMessage.ReportName;
			if(newSeries.Series.Title!=seriesTitle) {
				newSeries.Series.Title=seriesTitle;
				newScatter.Title=seriesTitle;
				newRaSeries.Series.Title=seriesTitle;
				newRegression.Title=seriesTitle+" - Linear Fit";
				newMaSeries.Series.Title=seriesTitle+" - Moving Average";
				reassignItems=true;
			}
			if(newSeries.Series.Color!=clr) {
				reassignItems=true;
				newSeries.Series.Color=clr;
				newMaSeries.Series.Color=clr;
				newRaSeries.Series.Color=clr;
				newRegression.Color=clr;
			}
			LineStyle line = OxyPlotHelpers.GetOxyLineStyle(driverMessage.LineType);
			if(newSeries.Series.LineStyle!=line) {
				reassignItems=true;
				newSeries.Series.LineStyle=line;
				newMaSeries.Series.LineStyle=line;
				newRaSeries.Series.LineStyle=line;
			}
			if(newSeries.Series.StrokeThickness!=driverMessage.LineWidth) {
				reassignItems=true;
				newSeries.Series.StrokeThickness=driverMessage.LineWidth;
				newMaSeries.Series.StrokeThickness=driverMessage.LineWidth;
				newRaSeries.Series.StrokeThickness=driverMessage.LineWidth;
				newRegression.StrokeThickness=driverMessage.LineWidth;
			}
			// SetDriversSeriesMarkerSize resizes every active driver, not only this one, using
			// each driver's own scatter size.
			if(newSeries.Series.MarkerSize!=driverMessage.MarkerSize||newScatter.MarkerSize!=driverMessage.MarkerSize) {
				reassignItems=true;
				newScatter.MarkerSize=driverMessage.MarkerSize;
				SetDriversSeriesMarkerSize();
			}
			MarkerType mrkrType = OxyPlotHelpers.ConvertMarkerStyle(driverMessage.MarkerStyle);
			if(newSeries.Series.MarkerType!=mrkrType||newScatter.MarkerType!=mrkrType) {
				reassignItems=true;
				newSeries.Series.MarkerType=mrkrType;
				newMaSeries.Series.MarkerType=mrkrType;
				newRaSeries.Series.MarkerType=mrkrType;
				newScatter.MarkerType=mrkrType;
			}
			OxyColor mrkrClr = OxyPlotHelpers.GetOxyColor(driverMessage.MarkerColour);
			if(newSeries.Series.MarkerFill!=mrkrClr) {
				reassignItems=true;
				newSeries.Series.MarkerFill=mrkrClr;
				newMaSeries.Series.MarkerFill=mrkrClr;
				newRaSeries.Series.MarkerFill=mrkrClr;
				newScatter.MarkerFill=mrkrClr;
			}
			return reassignItems;
		}
	}
	/// <summary>
	/// Moves the stint and all its laps to the overriding driver, then rebuilds so each point lands
	/// in that driver's series.
	/// </summary>
	public bool HandleDriverOverrideUIUpdateMessage(DriverOverrideUIUpdateMessage driverOverrideUIUpdateMessage,
		bool allowRefresh) {
		IEnumerable<ScatterPlotLapItem> laps = Laps.Where(x => x.StintId==driverOverrideUIUpdateMessage.StintID);
		ScatterPlotStintItem stints = Stints.FirstOrDefault(x => x.StintId==driverOverrideUIUpdateMessage.StintID);
		if(stints!=null) {
			stints.DriverName=driverOverrideUIUpdateMessage.DriverID;
		}
		laps.ForEach(x => x.DriverName=driverOverrideUIUpdateMessage.DriverID);
		// && binds tighter than ||: false when a full lap graph has no lap in the stint, or a full
		// stint graph has no such stint.
		if(IsFullLapGraph()&&!laps.Any()||IsFullStintGraph()&&stints==null) {
			return false;
		}
		if(allowRefresh) {
			UpdateFullSeries();
		}
		return true;
	}
	/// <summary>
	/// Returns null when the axis mode is missing or the provider has no property with the mode's
	/// Id; otherwise the value passes through the settings container's PostprocessDataPoint, where
	/// a null result leaves the point undefined.
	/// </summary>
	private double? GetPointValue(IScatterPlotProvider pointProvider,ScatterPlotDataType parameter,bool isY) {
		if(parameter==null) {
			return null;
		}
		if(!pointProvider.Properties.ContainsKey(parameter.Id)) {
			return null;
		}
		return _seriesSettingsContainer.PostprocessDataPoint(pointProvider.Properties[parameter.Id],isY);
	}
	/// <summary>
	/// Clears every car and driver series and re-adds points from the cache in list order. Extra
	/// calculations are off for each point, so the moving and raising averages stay empty here;
	/// only the regressions are recomputed, when asked.
	/// </summary>
	protected void UpdateFullSeries(bool calculateRegressions = true) {
		ClearAllData();
		if(IsFullStintGraph()) {
			Stints.ForEach(x => UpdateSeries(x,false,false));
		} else if(IsFullLapGraph()) {
			int prevLapNum = -1;
			foreach(ScatterPlotLapItem lap in Laps) {
				bool addNullPoint = prevLapNum!=-1&&lap.LapNumber!=prevLapNum+1; //lap has been filtered if the previous lap number wasn't lapNumber-1
				//also check to make sure the row doesn't contain an out-lap
				if(lap.IsOutLap) {
					addNullPoint=true;
				}
				UpdateSeries(lap,false,false,addNullPoint,false);
				prevLapNum=lap.LapNumber;
			}
		} else if(IsStintVsLap()||IsLapVsStint()) {
			// Starts from Guid.Empty, so the first lap of the first stint also adds a break.
			Guid prevStintId = Guid.Empty;
			foreach(ScatterPlotLapItem lap in Laps) {
				ScatterPlotStintItem stint = Stints.FirstOrDefault(s => s.StintId==lap.StintId);
				if(stint==null) {
					continue;
				}
				bool firstInStint = prevStintId!=stint.StintId;
				prevStintId=stint.StintId;
				if(IsStintVsLap()) {
					// Here firstInStint is addNullValue, which adds a break whatever
					// BreakLineBetweenNullPoints says; lap gaps in full lap graphs are only
					// inserted breaks.
					UpdateSeries(stint,lap,false,firstInStint,false,false);
				} else {
					UpdateSeries(lap,stint,false,firstInStint,false,false);
				}
			}
		}
		if(calculateRegressions) {
			CalculateAllRegressions();
		}
	}
	/// <summary>
	/// False whenever the settings container is not a ScatterPlotSeriesSettingsContainer.
	/// </summary>
	public bool IsRegressionVisible() {
		return _seriesSettingsContainer is ScatterPlotSeriesSettingsContainer ss && ss.BestFitVisible;
	}
	public void RecalculateRegressions() {
		if(IsRegressionVisible()) {
			CalculateAllRegressions();
		}
	}
	/// <summary>
	/// Sorts the list returned by Laps by lap number before rebuilding, so the gap check in
	/// UpdateFullSeries sees laps in order; example laps 5, 3, 4 become 3, 4, 5 and no break is
	/// added.
	/// </summary>
	public void FullUpdateWithOrdering() {
		Laps.Sort((x,y) => x.LapNumber.CompareTo(y.LapNumber));
		UpdateFullSeries();
	}
	/// <summary>
	/// Clears every driver, active or not, so a reactivated driver does not show stale points.
	/// </summary>
	private void ClearAllData() {
		CarSeries.ClearAllData();
		CarMovingAverageSeries.ClearAllData();
		CarRaisingAverageSeries.ClearAllData();
		CarLinearRegressionSeries.Points.Clear();
		foreach(DriverPlotItem plotItem in DriverLookup.Values) {
			plotItem.Series.ClearAllData();
			plotItem.LinearRegressionSeries.Points.Clear();
			plotItem.MovingAverageSeries.ClearAllData();
			plotItem.RaisingAverageSeries.ClearAllData();
		}
	}
	private bool UpdateSeries(IScatterPlotProvider lap,bool runExtraCalculations) {
		return UpdateSeries(lap,runExtraCalculations,false);
	}
	private bool UpdateSeries(IScatterPlotProvider lap,bool runExtraCalculations,bool insertNullValue) {
		return UpdateSeriesInternal(lap,lap,runExtraCalculations,false,insertNullValue,true);
	}
	private bool UpdateSeries(IScatterPlotProvider lap,bool runExtraCalculations,bool addNullValue,bool insertNullValue) {
		return UpdateSeriesInternal(lap,lap,runExtraCalculations,addNullValue,insertNullValue,true);
	}
	/// <summary>
	/// The Y provider comes first in this overload's parameters and is swapped into
	/// UpdateSeriesInternal's X-then-Y order.
	/// </summary>
	private bool UpdateSeries(IScatterPlotProvider yAxisProvider,IScatterPlotProvider xAxisProvider,bool runExtraCalculations,bool addNullValue,bool insertNullValue) {
		return UpdateSeriesInternal(xAxisProvider,yAxisProvider,runExtraCalculations,addNullValue,insertNullValue,true);
	}
	private bool UpdateSeries(IScatterPlotProvider lap,bool runExtraCalculations,bool addNullValue,bool insertNullValue,bool allowRefresh) {
		return UpdateSeriesInternal(lap,lap,runExtraCalculations,addNullValue,insertNullValue,allowRefresh);
	}
	private bool UpdateSeries(IScatterPlotProvider yAxisProvider,IScatterPlotProvider xAxisProvider,bool runExtraCalculations,bool addNullValue,bool insertNullValue,bool allowRefresh) {
		return UpdateSeriesInternal(xAxisProvider,yAxisProvider,runExtraCalculations,addNullValue,insertNullValue,allowRefresh);
	}
	/// <summary>
	/// Stores the point of one lap or stint in the car's series and in its driver's series. X and Y
	/// come from their own providers; the lap, where there is one, gives the reference number. A
	/// value that the filter drops leaves an undefined point (a break in the line when
	/// BreakLineBetweenNullPoints is set). addNullValue breaks the line before the point;
	/// insertNullValue does so when BreakLineBetweenNullPoints is set. Returns true when a single
	/// point appended to the plotted series would not show the change (a break was added, a point
	/// was replaced or moved to another driver), so the caller redraws every point.
	/// </summary>
	private bool UpdateSeriesInternal(IScatterPlotProvider xAxisProvider,IScatterPlotProvider yAxisProvider,bool runExtraCalculations,bool addNullValue,bool insertNullValue,bool allowRefresh) {
		// Either provider null, for example a lap or stint not found in the cache, plots nothing
		// and reports no full update.
		if(xAxisProvider==null||yAxisProvider==null) {
			return false;
		}
		// The lap gives the reference number and driver when it feeds Y; otherwise the X provider
		// does. In a stint-vs-lap graph the X lap is used, in a full stint graph the stint.
		IScatterPlotProvider referenceProvider = yAxisProvider is ScatterPlotLapItem ? yAxisProvider : xAxisProvider;
		int referenceNumber = referenceProvider.ReferenceValue;
		string driverName = referenceProvider.DriverName;
		// Breaks default to on when the container is not a ScatterPlotSeriesSettingsContainer.
		bool breakLineBetweenNullPoints = _seriesSettingsContainer is not ScatterPlotSeriesSettingsContainer ss||ss.BreakLineBetweenNullPoints;
		double? xValue = GetPointValue(xAxisProvider,_xAxisMode,false);
		double? yValue = GetPointValue(yAxisProvider,_yAxisMode,true);
		DriverPlotItem driverItem = null;
		if(!string.IsNullOrEmpty(driverName)) {
			DriverLookup.TryGetValue(driverName,out driverItem);
		}
		bool isFullUpdate = false;
		if(addNullValue||(insertNullValue&&breakLineBetweenNullPoints)) {
			// The break carries no lap's reference number, so it never hides the lap's own point.
			CarSeries.AddUndefinedPoint(int.MinValue);
			driverItem?.Series?.AddUndefinedPoint(int.MinValue);
			isFullUpdate=true;
		}
		// A point already held for this reference is a replacement, which an appended point cannot
		// show.
		if(CarSeries.DataPoints.Any(x => x.ReferenceNumber==referenceNumber)) {
			isFullUpdate=true;
		}
		// Only a point with both values is stored; otherwise any earlier point for the reference
		// is removed and, with breaks on, an undefined point takes its reference.
		if(xValue.HasValue&&yValue.HasValue) {
			ReplaceOrAddDataPoint(CarSeries,xValue.Value,yValue.Value,referenceNumber,xAxisProvider,yAxisProvider);
			if(driverItem?.Series!=null) {
				ReplaceOrAddDataPoint(driverItem.Series,xValue.Value,yValue.Value,referenceNumber,xAxisProvider,yAxisProvider);
			}
		} else {
			CarSeries.RemoveDataPoint(referenceNumber);
			driverItem?.Series?.RemoveDataPoint(referenceNumber);
			if(breakLineBetweenNullPoints) {
				CarSeries.AddUndefinedPoint(referenceNumber);
				driverItem?.Series?.AddUndefinedPoint(referenceNumber);
			}
		}
		// The point may have belonged to another driver before a driver change; removing it there
		// also calls for a full redraw.
		if(ReassignDataPointToDriver(driverName,referenceNumber)) {
			isFullUpdate=true;
		}
		// Averages are recomputed only for the car and the point's driver, while regressions cover
		// every active driver.
		if(runExtraCalculations&&allowRefresh) {
			if(IsRegressionVisible()) {
				CalculateAllRegressions();
			}
			if(IsRaisingAverageEnabled()) {
				CalculateAllRaisingAverages(driverName);
			}
			if(IsMovingAverageEnabled()) {
				CalculateAllMovingAverages(driverName);
			}
		}
		return isFullUpdate;
	}
	/// <summary>
	/// Removes the reference number from every driver except driverName; returns true if any driver
	/// held it. An empty name leaves all drivers untouched.
	/// </summary>
	private bool ReassignDataPointToDriver(string driverName,int referenceNumber) {
		if(string.IsNullOrEmpty(driverName)) {
			return false;
		}
		bool result = false;
		foreach(KeyValuePair<string,DriverPlotItem> driverPlotItem in DriverLookup.Where(x => x.Key!=driverName)) {
			if(driverPlotItem.Value.Series.RemoveDataPoint(referenceNumber)) {
				result=true;
			}
		}
		return result;
	}
	/// <summary>
	/// Any older point with the same reference is removed first, so each reference appears once and
	/// an updated point moves to the end of the list.
	/// </summary>
	private void ReplaceOrAddDataPoint(SeriesContainer series,double xValue,double yValue,int referenceNumber,IScatterPlotProvider xProvider,IScatterPlotProvider yProvider) {
		if(series.DataPoints.Any(x => x.ReferenceNumber==referenceNumber)) {
			series.DataPoints.RemoveAll(x => x.ReferenceNumber==referenceNumber);
		}
		series.DataPoints.Add(new DataPointContainer(xValue,yValue,referenceNumber,xProvider,yProvider));
	}
	public void ClearRaisingAverages() {
		CarRaisingAverageSeries.ClearAllData();
		foreach(KeyValuePair<string,DriverPlotItem> plot in DriverLookup) {
			plot.Value.RaisingAverageSeries.ClearAllData();
		}
	}
	/// <summary>
	/// Needs an X mode tracked by lap number, a Y mode that allows the raising average and
	/// RASeriesVisible set; false when either mode is null.
	/// </summary>
	public bool IsRaisingAverageEnabled() {
		bool raVisible = false;
		if(_seriesSettingsContainer is ScatterPlotSeriesSettingsContainer ss) {
			raVisible=ss.RASeriesVisible;
		}
		return _xAxisMode?.TrackStatusMode==eTrackStatusMode.ByLapNumber&&(_yAxisMode?.AllowedOnYAxisForRaisingAverage ?? false)&&raVisible;
	}
	private void CalculateAllRaisingAverages() {
		CalculateAllRaisingAverages(null);
	}
	private void CalculateAllRaisingAverages(string driverId) {
		CalculateRaisingAverage(CarSeries,CarRaisingAverageSeries);
		foreach(KeyValuePair<string,DriverPlotItem> plotItem in DriverLookup.Where(item => item.Value.IsActive)) {
			if(String.IsNullOrEmpty(driverId)||plotItem.Key==driverId) {
				CalculateRaisingAverage(plotItem.Value.Series,plotItem.Value.RaisingAverageSeries);
			}
		}
	}
	/// <summary>
	/// Keeps defined points with X above 1, drops in, out and track-limit laps as set, sorts by Y
	/// and plots a running mean against the point count. Example ascending Y 10, 12, 14: averages
	/// 10, 11, 12 at X 1, 2, 3; with the percent X the X values are 33.3, 66.7, 100.
	/// </summary>
	protected virtual void CalculateRaisingAverage(SeriesContainer mainSeries,SeriesContainer raisingAverageSeries) {
		raisingAverageSeries.ClearAllData();
		List<DataPointContainer> points = mainSeries.DataPoints.Where(x => x.IsDefined() && x.X>1).ToList();
		bool calculateAvg = true;
		bool removeInLaps = true;
		bool removeOutLaps = true;
		// Defaults when the container is not the scatter settings type: averaging on, in and out
		// laps removed, track-limit laps kept.
		bool removeTLW = false;
		if(_seriesSettingsContainer is ScatterPlotSeriesSettingsContainer ss) {
			calculateAvg=ss.CalculateAverage;
			removeInLaps=ss.RemoveInLaps;
			removeOutLaps=ss.RemoveOutLaps;
			removeTLW=ss.RemoveTLW;
		}
		if(removeInLaps||removeOutLaps||removeTLW) {
			List<DataPointContainer> newPoints = new List<DataPointContainer>();
			foreach(DataPointContainer point in points) {
				bool useLap = true;
				// Only lap-based X providers can be dropped; stint points always pass.
				if(point.XProvider is ScatterPlotLapItem lap) {
					if(removeInLaps&&lap.IsInLap) {
						useLap=false;
					}
					if(removeOutLaps&&lap.IsOutLap) {
						useLap=false;
					}
					if(removeTLW&&lap.IsTrackLimits) {
						useLap=false;
					}
				}
				if(useLap) {
					newPoints.Add(point);
				}
			}
			points=newPoints;
		}
		// The sort is on Y, so the X of the result is a rank and no longer the lap's X value.
		if(_sortsAscending) {
			points.Sort((x,y) => x.Y.Value.CompareTo(y.Y.Value));
		} else {
			points.Sort((x,y) => y.Y.Value.CompareTo(x.Y.Value));
		}
		double average = 0;
		int count = 0;
		int maxCount = points.Count;
		if(_xAxisIsPercent) {
			foreach(DataPointContainer point in points) {
				if(calculateAvg) {
					// Running mean update: with an average of 11 over 2 points and a next Y of 14
					// it gives (11*2+14)/3 = 12. With CalculateAverage off each point just plots
					// its own sorted Y.
					average=((average*count)+point.Y.Value)/(count+1);
				} else {
					average=point.Y.Value;
				}
				count++;
				// maxCount is at least 1 whenever this loop runs, so the division never meets
				// zero; the last point is always at 100.
				raisingAverageSeries.DataPoints.Add(new DataPointContainer(((double)count/maxCount)*100,average,count,point.XProvider,point.YProvider));
			}
		} else {
			foreach(DataPointContainer point in points) {
				if(calculateAvg) {
					average=((average*count)+point.Y.Value)/(count+1);
				} else {
					average=point.Y.Value;
				}
				count++;
				raisingAverageSeries.DataPoints.Add(new DataPointContainer(count,average,count,point.XProvider,point.YProvider));
			}
		}
	}
	public void ChangeSortDirection(bool sortsAscending) {
		_sortsAscending=sortsAscending;
	}
	/// <summary>
	/// Rebuilds the points after the change; the raising averages are recomputed only by their own
	/// calculations.
	/// </summary>
	public void ChangeXAxisIsPercent(bool xAxisIsPercent) {
		_xAxisIsPercent=xAxisIsPercent;
		UpdateFullSeries();
	}
	public void ClearMovingAverages() {
		CarMovingAverageSeries.ClearAllData();
		foreach(KeyValuePair<string,DriverPlotItem> plot in DriverLookup) {
			plot.Value.MovingAverageSeries.ClearAllData();
		}
	}
	/// <summary>
	/// Uses the same Y-axis flag as the raising average to allow a moving average.
	/// </summary>
	public bool IsMovingAverageEnabled() {
		bool maVisible = false;
		if(_seriesSettingsContainer is ScatterPlotSeriesSettingsContainer ss) {
			maVisible=ss.MovingAverageVisible;
		}
		return _xAxisMode?.TrackStatusMode==eTrackStatusMode.ByLapNumber&&(_yAxisMode?.AllowedOnYAxisForRaisingAverage ?? false)&&maVisible;
	}
	private void CalculateAllMovingAverages() {
		CalculateAllMovingAverages(null);
	}
	private void CalculateAllMovingAverages(string driverId) {
		CalculateMovingAverage(CarSeries,CarMovingAverageSeries);
		foreach(KeyValuePair<string,DriverPlotItem> plotItem in DriverLookup.Where(item => item.Value.IsActive)) {
			if(String.IsNullOrEmpty(driverId)||plotItem.Key==driverId) {
				CalculateMovingAverage(plotItem.Value.Series,plotItem.Value.MovingAverageSeries);
			}
		}
	}
	/// <summary>
	/// For each kept point averages the Y of up to MovingAverageLapsBefore points before it and
	/// MovingAverageLapsAfter after it in list order, clipped at both ends, and keeps the point's X
	/// and reference. Example before 2, after 1, five points: index 0 averages points 0 to 1, index
	/// 3 averages 1 to 4.
	/// </summary>
	protected virtual void CalculateMovingAverage(SeriesContainer mainSeries,SeriesContainer movingAverageSeries) {
		movingAverageSeries.ClearAllData();
		// With no scatter settings container both widths stay 0, so each point averages only
		// itself.
		int numLapsBefore = 0;
		int numLapsAfter = 0;
		bool removeInLaps = true;
		bool removeOutLaps = true;
		bool removeTLW = false;
		if(_seriesSettingsContainer is ScatterPlotSeriesSettingsContainer ss) {
			numLapsBefore=ss.MovingAverageLapsBefore;
			numLapsAfter=ss.MovingAverageLapsAfter;
			removeInLaps=ss.RemoveInLaps;
			removeOutLaps=ss.RemoveOutLaps;
			removeTLW=ss.RemoveTLW;
		}
		List<DataPointContainer> points = mainSeries.DataPoints.Where(x => x.IsDefined()).ToList();
		if(removeInLaps||removeOutLaps||removeTLW) {
			List<DataPointContainer> newPoints = new List<DataPointContainer>();
			foreach(DataPointContainer point in points) {
				bool useLap = true;
				if(point.XProvider is ScatterPlotLapItem lap) {
					if(removeInLaps&&lap.IsInLap) {
						useLap=false;
					}
					if(removeOutLaps&&lap.IsOutLap) {
						useLap=false;
					}
					if(removeTLW&&lap.IsTrackLimits) {
						useLap=false;
					}
				}
				if(useLap) {
					newPoints.Add(point);
				}
			}
			points=newPoints;
		}
		// The window counts the kept points, not lap numbers, so a removed lap does not widen it;
		// count is always at least 1.
		for(int ctr = 0;ctr<points.Count;ctr++) {
			int startPoint = Math.Max(0,ctr-numLapsBefore);
			int endPoint = Math.Min(points.Count-1,ctr+numLapsAfter);
			int count = 0;
			double average = 0;
			for(int ctr1 = startPoint;ctr1<=endPoint;ctr1++) {
				average+=points[ctr1].Y!.Value;
				count++;
			}
			if(count>0) {
				movingAverageSeries.DataPoints.Add(new DataPointContainer(points[ctr].X,average/count,points[ctr].ReferenceNumber,points[ctr].XProvider,points[ctr].YProvider));
			}
		}
	}
	/// <summary>
	/// Inactive drivers keep their old fit, which GetCarSeries does not return.
	/// </summary>
	private void CalculateAllRegressions() {
		CalculateLinearRegression(CarSeries,CarLinearRegressionSeries);
		foreach(KeyValuePair<string,DriverPlotItem> plotItem in DriverLookup.Where( 
			item => item.Value.IsActive)) {
			CalculateLinearRegression(plotItem.Value.Series,plotItem.Value.LinearRegressionSeries);
		}
	}
	/// <summary>
	/// Compares each later row's entry, read through Columns, with the first row's and returns true
	/// on the first difference; false for fewer than two rows.
	/// </summary>
	private bool SanitizedListContainsUniqueX(MultivariateSample sanitizedPoints) {
		for(int ctr = 1;ctr<sanitizedPoints.Count;ctr++) {
			if(!object.Equals(sanitizedPoints.Columns(0,ctr,0),sanitizedPoints.Columns(0,0,0)))
				return true;
		}
		return false;
	}
	/// <summary>
	/// Fits a line through the defined points and draws it as two points at the ends of the X
	/// range; with three or fewer points, or only one distinct X, the fit series is left empty.
	/// </summary>
	protected virtual void CalculateLinearRegression(SeriesContainer mainSeries,HHOxyLineSeries regressionSeries) {
		MultivariateSample sanitizedPoints = new MultivariateSample("xValue","yValue");
		IEnumerable<DataPointContainer> xyList = mainSeries.DataPoints.Where(x => x.IsDefined());
		xyList.ForEach(x => sanitizedPoints.Add(x.X!.Value,x.Y!.Value));
		regressionSeries.Points.Clear();
		if(sanitizedPoints.Count>2&&SanitizedListContainsUniqueX(sanitizedPoints)) {
			MultiLinearRegressionResult result = sanitizedPoints.LinearRegression(1);
			double slope = result.Parameters[0].Estimate.Value;
			double offset = result.Parameters[1].Estimate.Value;
			// The loop moves min up to the largest X and max down to the smallest, so the two
			// points added span the whole X range.
			double min = double.MinValue;
			double max = double.MaxValue;
			foreach(DataPointContainer xy in xyList) {
				if(xy.X>min) {
					min=xy.X.Value;
				}
				if(xy.X<max) {
					max=xy.X.Value;
				}
			}
			if(min!=double.MinValue&&max!=double.MaxValue) {
				regressionSeries.Points.Add(new DataPoint(max,(max*slope)+offset));
				regressionSeries.Points.Add(new DataPoint(min,(min*slope)+offset));
			}
		}
	}
	/// <summary>
	/// For drivers returns each active driver that passes the car, category or driver selection,
	/// the categorisation filter and, when ShowInCar is set, is in the car; for the car returns its
	/// own series when its category or car is selected. The order is basic, fit, moving average,
	/// raising average.
	/// </summary>
	public virtual IEnumerable<Series> GetCarSeries(bool isDriver,FilterObject filterObject) {
		var result = new List<Series>();
		bool usePoints = false;
		bool showBasicGraphSeries = true;
		bool showBestFit = false;
		bool showMa = false;
		bool showRa = false;
		// Defaults when the container is not the scatter settings type: the basic series shown as
		// a line and all derived series hidden.
		if(_seriesSettingsContainer is ScatterPlotSeriesSettingsContainer ss) {
			usePoints=ss.ShowBasicGraphSeriesAsScatter;
			showBasicGraphSeries=ss.BasicGraphSeriesVisible;
			showBestFit=ss.BestFitVisible;
			showMa=ss.MovingAverageVisible;
			showRa=ss.RASeriesVisible;
		}
		if(isDriver) {
			foreach(KeyValuePair<string,DriverPlotItem> plotItem in DriverLookup.Where(item => item.Value.IsActive)) {
				string driverName = plotItem.Key;
				if((filterObject.IsCategorySelected(CategoryID)||filterObject.IsCarSelected(CarID))
					||filterObject.IsDriverSelected(CarID,driverName)) {
					if(filterObject.IsDriverCategorisationSelected(plotItem.Value.Categorisation)) {
						if(!filterObject.ShowInCar || plotItem.Value.IsInCar) {
							if(showBasicGraphSeries) {
								if(usePoints) {
									result.Add(plotItem.Value.ScatterSeries);
								} else {
									result.Add(plotItem.Value.Series.Series);
								}
							}
							if(showBestFit) {
								result.Add(plotItem.Value.LinearRegressionSeries);
							}
							if(showMa) {
								result.Add(plotItem.Value.MovingAverageSeries.Series);
							}
							if(showRa) {
								result.Add(plotItem.Value.RaisingAverageSeries.Series);
							}
						}
					}
				}
			}
		} else {
			if(!filterObject.IsCategorySelected(CategoryID)&&!filterObject.IsCarSelected(CarID)) {
				return result;
			}
			if(showBasicGraphSeries) {
				if(usePoints) {
					result.Add(CarScatterSeries);
				} else {
					result.Add(CarSeries.Series);
				}
			}
			if(showBestFit) {
				result.Add(CarLinearRegressionSeries);
			}
			if(showMa) {
				result.Add(CarMovingAverageSeries.Series);
			}
			if(showRa) {
				result.Add(CarRaisingAverageSeries.Series);
			}
		}
		return result;
	}
	/// <summary>
	/// Unhooks from the settings container so later setting changes no longer rebuild this car's
	/// series or call into the plot control.
	/// </summary>
	public void Dispose() {
		ClearAllData();
		DriverLookup.Clear();
		if(_seriesSettingsContainer!=null) {
			_seriesSettingsContainer.PropertyChanged-=OnSeriesSettingsContainer_PropertyChanged;
		}
		_plotUserControl=null;
	}
}
