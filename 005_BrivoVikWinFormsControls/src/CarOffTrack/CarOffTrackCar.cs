/*
 * Tracks one car's position on track and flags when it appears to have stopped. Sector and
 * loop-crossing messages update the current sector name, applying aliases from the caller's
 * lookup, and clear GPSAlarm. Sector messages also set an estimated exit time. GPS messages are
 * buffered in batches of five, and their mean step distance is compared with a tolerance derived
 * from the speed. GPSAlarm is raised only while CarStatus, set by the caller, is Racing or Pitted.
 */
using BeldeVel.Core.NETStandard.Helpers;
using BrivoVik.Core.Definitions.Enums;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.CarOffTrack
{
    public class CarOffTrackCar
    {
        public string CarId;
        public string CurrentSector = "";
        /// <summary>
        /// This -1 and the double.MaxValue below mark that no sector message has been handled yet.
        /// </summary>
        public int CurrentSectorIndex = -1;
        public double EstimatedExitTime = double.MaxValue;
        public eCarStatus CarStatus;

        private List<GpsUIUpdateMessage> _gpsMessages = new();

        public bool GPSAlarm = false;
        private double _distanceTolerance = 0;
        public CarOffTrackCar(string carId, double speed)
        {
            CarId = carId;
            UpdateDistanceTolerance(speed);
        }

        public void UpdateDistanceTolerance(double speed)
        {
            // The tolerance is speed / 3.6 / 5; for example, a speed of 72 gives 20 and then 4.0,
            // so a batch whose mean step is under 4.0 can raise the alarm.
            _distanceTolerance = (speed / 3.6) / 5;
        }
       

        public void HandleSectorMessage(SectorUIUpdateMessage sectorMessage, Dictionary<string, string> loopAliasLookup)
        {
            if (sectorMessage.SectorMode != eSectorTypes.Loop)
            {
                return;
            }
            if (string.IsNullOrEmpty(sectorMessage.NextSectorName))
            {
                return;
            }
            // The expected sector time is the green average, or the yellow average when the track
            // is not green; the exit estimate below adds it to the sector exit time.
            double green = sectorMessage.NextSectorAverageGreen;
            if (sectorMessage.TrackStatus != eTrackStatus.Green)
            {
                green = sectorMessage.NextSectorAverageYellow;
            }


            CurrentSector = sectorMessage.NextSectorName;
            // An alias replaces the sector name only when the lookup holds a non-empty value for
            // it; otherwise the raw name stays.
            if (loopAliasLookup.ContainsKey(CurrentSector))
            {
                if (!string.IsNullOrEmpty(loopAliasLookup[CurrentSector]))
                {
                    CurrentSector = loopAliasLookup[CurrentSector];
                }

            }
            CurrentSectorIndex = sectorMessage.NextSectorIndex;
            EstimatedExitTime = sectorMessage.SectorExitTime + green;
            GPSAlarm = false;

        }

        public void HandleLoopUpdateMessage(LoopCrossingUIUpdateMessage loopMessage, Dictionary<string, string> loopAliasLookup)
        {
            CurrentSector = loopMessage.LoopNumber;
            if (loopAliasLookup.ContainsKey(CurrentSector))
            {
                if (!string.IsNullOrEmpty(loopAliasLookup[CurrentSector]))
                {
                    CurrentSector = loopAliasLookup[CurrentSector];
                }
            }
            GPSAlarm = false;

        }

        public void HandleGPSMessage(GpsUIUpdateMessage gpsMessage)
        {
            _gpsMessages.Add(gpsMessage);
            // Every fifth message evaluates the batch: five points give four gaps, so steps of 1,
            // 1, 2 and 0 sum to 4 with a mean of 1.0. The buffer is then cleared so batches never
            // overlap, and the alarm keeps its value until the next batch or the next sector or
            // loop message.
            if (_gpsMessages.Count >= 5)
            {
                double totalDistance = 0;
                for (int i = 1; i < _gpsMessages.Count; i++)
                {
                    totalDistance += GpsPointHelpers.GetDistanceBetweenTwoPoints(_gpsMessages[i - 1].Latitude, _gpsMessages[i - 1].Longitude, _gpsMessages[i].Latitude, _gpsMessages[i].Longitude);

                }

                double avg = totalDistance / (_gpsMessages.Count - 1);
                _gpsMessages.Clear();
                GPSAlarm = avg < _distanceTolerance && (CarStatus == eCarStatus.Racing || CarStatus == eCarStatus.Pitted);
            }
        }
    }
}
