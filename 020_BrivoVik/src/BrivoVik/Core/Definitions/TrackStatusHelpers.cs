/*
 * Sorts eTrackStatus values into green, yellow and red groups and turns a status into text. A
 * status outside all three lists belongs to none of the groups.
 */
using BeldeVel.Core.NETStandard.Extensions;
using BrivoVik.Core.Definitions.Enums;
using System;

namespace BrivoVik.Core.Definitions
{
    public static class TrackStatusHelpers
    {
        public static Boolean IsTrackStatusGreen(eTrackStatus aTrackStatus)
        {
            // LocalYellow counts as green here, and IsTrackStatusYellow does not list it, so it is
            // never treated as yellow.
            return aTrackStatus == eTrackStatus.Green || aTrackStatus == eTrackStatus.LocalYellow;
        }

        /// <summary>
        /// This is the only extension method in the class, so it can also be called as
        /// status.IsTrackStatusYellow().
        /// </summary>
        public static Boolean IsTrackStatusYellow(this eTrackStatus aTrackStatus)
        {
            return aTrackStatus == eTrackStatus.Yellow || 
                   aTrackStatus == eTrackStatus.VirtualSafetyCar || 
                   aTrackStatus == eTrackStatus.PrepareForFCY || 
                   aTrackStatus == eTrackStatus.FullCourseYellow || 
                   aTrackStatus == eTrackStatus.SlowZone || 
                   aTrackStatus == eTrackStatus.SlowZoneCode60 ||  
                   aTrackStatus == eTrackStatus.SlowZoneCode120;
        }

        public static string GetTrackStatusAsString(eTrackStatus aTrackStatus)
        {
            // A numeric value with no enum member maps to "Unknown"; a status under several names
            // (the joins at the end of eTrackStatus) gives its first.
            return aTrackStatus.GetFirstName() ?? "Unknown";
        }

        public static Boolean IsTrackStatusRed(eTrackStatus aTrackStatus)
        {
            // Only Red itself matches; every other status returns false.
            return aTrackStatus == eTrackStatus.Red;
        }
    }
}
