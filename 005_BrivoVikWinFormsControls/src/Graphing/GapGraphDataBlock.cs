/*
 * Plain data holders for the gap graph: a lap record that carries its own list of sector records,
 * a separate sector record, and a lap-sector value struct; none has any behaviour beyond its
 * constructors.
 */
using System;
using System.Collections.Generic;
using BeldeVel.ProjectFramework.Definitions;
using BrivoVik.Core;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.DAL;
using BeldeVel.Core.WinForms.Controls;
using BrivoVik.Desktop.Definitions;
using MoreLinq;

namespace BrivoVik.WinFormsControls.Graphing;

public class GapGraphLapItem
{
	/// <summary>
	/// Sets only the lap number; every other member keeps its default, except TrackStatus, which
	/// the property initializer sets to Green.
	/// </summary>
	public GapGraphLapItem(int lapNumber)
	{
		LapNumber = lapNumber;
	}

	public GapGraphLapItem(
		Guid aLapID,
		int aLapNumber,
		double aLapElapsedTime,
		double aLapTime,
		int stintLapNumber,
		eTrackStatus trackStatus)
	{
		LapID = aLapID;
		LapNumber = aLapNumber;
		LapElapsedTime = aLapElapsedTime;
		LapTime = aLapTime;
		StintLapNumber = stintLapNumber;
		TrackStatus = trackStatus;
	}

	public Guid LapID { get; set; }

	public int LapNumber;

	public double LapElapsedTime;

	public double LapTime;

	public int StintLapNumber { get; set; }

	public eTrackStatus TrackStatus { get; set; } = eTrackStatus.Green;

	public eCarStatus CarStatus { get; set; }

	/// <summary>
	/// Created per instance, so it is never null after construction; neither constructor fills it,
	/// so sectors are added afterwards.
	/// </summary>
	public List<GapGraphSectorItem> Sectors = new List<GapGraphSectorItem>();
}

public class GapGraphSectorItem
{
	public GapGraphSectorItem(
		int lapNumber,
		string sectorName,
		double sectorElapsedTime,
		double sectorTime)
	{
		LapNumber = lapNumber;
		SectorName = sectorName;
		SectorElapsedTime = sectorElapsedTime;
		SectorTime = sectorTime;
	}

	public int LapNumber;

	public string SectorName;

	public double SectorElapsedTime;

	public double SectorTime;
}

/// <summary>
/// As a struct, each assignment or list read yields a copy, so changing a public field on a copy
/// leaves the stored value unchanged; LapID can be set only through the constructor.
/// </summary>
public struct GapGraphLapSectorItem
{
	public GapGraphLapSectorItem(
		Guid aLapID,
		int aLapNumber,
		int aSectorIndex,
		string aSectorName,
		double aElapsedTime,
		bool aLastSector,
		bool aElapsedTimeIsValid
	)
	{
		LapID = aLapID;
		LapNumber = aLapNumber;
		SectorIndex = aSectorIndex;
		SectorName = aSectorName;
		ElapsedTime = aElapsedTime;
		LastSector = aLastSector;
		ElapsedTimeIsValid = aElapsedTimeIsValid;
	}

	public Guid LapID { get; }

	public int LapNumber;

	public int SectorIndex;

	public string SectorName;

	public double ElapsedTime;

	public bool LastSector;

	public bool ElapsedTimeIsValid;
}
