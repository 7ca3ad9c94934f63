using System.Collections.Generic;

namespace BrivoVik.Core.Definitions.Communication.FIMEWC
{
    /// <summary>
    /// One row of the championship ranking feed. Members keep the feed's snake_case field names, so
    /// with name-based JSON binding a renamed member is simply left unset.
    /// </summary>
    public class RankingObject
    {
        public int data_id {  get; set; } 
        public string competitor_id {  get; set; }
        public string number {  get; set; }
        /// <summary>
        /// Nullable numbers stay null when the field is missing or null, so a real 0 can be told
        /// apart from "not sent".
        /// </summary>
        public int? pos {  get; set; }
        public int? starting_pos {  get; set; }
        public int? total_lap {  get; set; }
        public string team {  get; set; }
        public string team_nat {  get; set; }
        public string club {  get; set; }
        public string cat {  get; set; }
        /// <summary>
        /// The @ prefix lets the keyword be used as an identifier, so the member's name is still
        /// "class".
        /// </summary>
        public string @class {  get; set; }
        public string group {  get; set; }
        public int? current_driver {  get; set; }
        /// <summary>
        /// driver_names and driver_nats are independent lists and nothing here keeps their lengths
        /// equal, so check both bounds before pairing them by index.
        /// </summary>
        public List<string> driver_names {  get; set; }
        public List<string> driver_nats {  get; set; }
        public double? best_time {  get; set; }
        public double? best_time_lap {  get; set; }
        public double? lap_time {  get; set; }
        /// <summary>
        /// The gaps are strings, not numbers, so parse them before doing any arithmetic with them.
        /// </summary>
        public string gap_first {  get; set; }
        public string gap_prev {  get; set; }
        /// <summary>
        /// There is one member per split, so a track with more than ten intermediates has no place
        /// for the extra ones.
        /// </summary>
        public double? inter_1 {  get; set; }
        public double? inter_2 {  get; set; }
        public double? inter_3 { get; set; }
        public double? inter_4 {  get; set; }
        public double? inter_5 {  get; set; }
        public double? inter_6 {  get; set; }
        public double? inter_7 {  get; set; }
        public double? inter_8 {  get; set; }
        public double? inter_9 {  get; set; }
        public double? inter_10 {  get; set; }
        public double? best_inter_1 {  get; set; }
        public double? best_inter_2 {  get; set; }
        public double? best_inter_3 {  get; set; }
        public double? best_inter_4 {  get; set; }
        public double? best_inter_5 {  get; set; }
        public double? best_inter_6 {  get; set; }
        public double? best_inter_7 {  get; set; }
        public double? best_inter_8 {  get; set; }
        public double? best_inter_9 {  get; set; }
        public double? best_inter_10 {  get; set; }
        public string brand {  get; set; }
        public string model {  get; set; }
        public string vehicle {  get; set; }
        public int? total_pit_time {  get; set; }
        public int? total_pit_stop {  get; set; }
        public string tires {  get; set; }
        public int? status {  get; set; }
        public string status_img {  get; set; }
        public int? is_last {  get; set; }
        public int? ideal_time {  get; set; }
        public int? time_accuracy { get; set; }
        public int? pack {  get; set; }
    }
}
