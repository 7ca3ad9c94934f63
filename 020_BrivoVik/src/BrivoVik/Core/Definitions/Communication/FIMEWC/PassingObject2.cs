namespace BrivoVik.Core.Definitions.Communication.FIMEWC
{
    /// <summary>
    /// One passing record from the feed, named in snake_case like RankingObject.
    /// </summary>
    public class PassingObject2
    {
        public int data_id {  get; set; }
        public string competitor_id {  get; set; }
        public int? current_driver {  get; set; }
        /// <summary>
        /// loop_id and stopwatch_index are not nullable, so a missing field reads as 0, the same as
        /// a real 0.
        /// </summary>
        public int loop_id {  get; set; }
        public int stopwatch_index {  get; set; }
        public int? race_time {  get; set; }
        public int? lap {  get; set; }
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
        public string all_data {  get; set; }
        public string number {  get; set; }
        /// <summary>
        /// lap_time is int here but double? in RankingObject, so copying a value from there needs
        /// an explicit cast that drops the fraction.
        /// </summary>
        public int? lap_time {  get; set; }
        public int? ideal_time {  get; set; }
        public int? lap_since_stand {  get; set; }
        public int? track_time {  get; set; }
        public int? track_time_current_driver {  get; set; }
        public int? stand_time {  get; set; }
        public int? total_stand_time {  get; set; }
        public int? pit_in_passing {  get; set; }
        public int? total_cumulative_time {  get; set; }
        public string? status_img {  get; set; }
        /// <summary>
        /// This is long because a millisecond count overflows int after 2,147,483,647 ms, which is
        /// about 24.9 days.
        /// </summary>
        public long? epoch_ms {  get; set; }
        public int? pos_cat {  get; set; }
        public int? pos {  get; set; }
        public int? total_pit_stop {  get; set; }
        public int? pit_out_passing {  get; set; }
        public int? starting_pos {  get; set; }
        public int? passing_pos {  get; set; }
        public int? passing_pos_prev {  get; set; }
        public int? prev_lap_pos {  get; set; }
        public double? sp_best {  get; set; }
        public double? sp_avg_total {  get; set; }
        public double? sp_avg { get; set; }
    }
}
