/*
 * PassingObject2 is a flat record of one passing row, keyed by data_id and competitor_id. It holds
 * ten interval slots and many timing, position and speed values. AllData is a separate type with a
 * single int. Neither type has behavior beyond storing properties.
 */
namespace BrivoVik.Core.Definitions.Communication.ITS
{
    public class PassingObject2
    {
        public int data_id { get; set; }
        public string competitor_id { get; set; }
        /// <summary>
        /// The nullable ints and doubles here and below let a field stay null rather than default
        /// to 0 when no value is set.
        /// </summary>
        public int? current_driver { get; set; }
        public int loop_id { get; set; }
        public int stopwatch_index { get; set; }
        public int race_time { get; set; }
        public int? lap { get; set; }
        public double? inter_1 { get; set; }
        public double? inter_2 { get; set; }
        public double? inter_3 { get; set; }
        public double? inter_4 { get; set; }
        public double? inter_5 { get; set; }
        public double? inter_6 { get; set; }
        public double? inter_7 { get; set; }
        public double? inter_8 { get; set; }
        public double? inter_9 { get; set; }
        public double? inter_10 { get; set; }
        /// <summary>
        /// Held as a plain string; no property of PassingObject2 is of type AllData.
        /// </summary>
        public string all_data { get; set; }
        public string number { get; set; }
        public int? lap_time { get; set; }
        public int? ideal_time { get; set; }
        public int? lap_since_stand { get; set; }
        public int? track_time { get; set; }
        public int? track_time_current_driver { get; set; }
        public int? stand_time { get; set; }
        public int? total_stand_time { get; set; }
        public int? pit_in_passing { get; set; }
        public int? total_cumulative_time { get; set; }
        public string status_img { get; set; }
        public long? epoch_ms { get; set; }
        public int? pos_cat { get; set; }
        public int? pos { get; set; }
        public int? total_pit_stop { get; set; }
        public int? pit_out_passing { get; set; }
        public int? starting_pos { get; set; }
        public int? passing_pos { get; set; }
        public int? passing_pos_prev { get; set; }
        public int? prev_lap_pos { get; set; }
        public double? sp_best { get; set; }
        public double? sp_avg_total { get; set; }
        public double? sp_avg { get; set; }
    }

    public class AllData
    {
        public int BoucleJoker { get; set; }
    }

}
