/*
 * Plain property bags that a JSON deserializer fills from ITS responses: ranking rows, loop
 * passings, race control messages, race info and error bodies. They hold no logic and refer to no
 * other type in this namespace, so each can be read on its own. Every class except ErrorObject
 * starts with an int data_id. RankingObject makes most numbers nullable, so a null value in the
 * payload stays null instead of needing a default.
 */
using System.Collections.Generic;

namespace BrivoVik.Core.Definitions.Communication.ITS
{
    public class RankingObject
    {
        public int data_id { get; set; }
        public string competitor_id { get; set; }
        public string? number { get; set; }
        public int? pos { get; set; }
        public int? starting_pos { get; set; }
        public int? total_lap { get; set; }
        public string? team { get;set; }
        public string? team_nat { get; set; }
        public string? club { get; set; }
        public string? cat { get; set; }
        /// <summary>
        /// The @ prefix lets a C# keyword serve as a property name. The property is still named
        /// class, and that is the name serializers match.
        /// </summary>
        public string? @class { get; set; }
        public string group { get; set; }
        public int? current_driver { get;set; }
        public List<string> driver_names { get; set; }
        public List<string> driver_nats { get; set; }
        public double? best_time { get; set; }
        public double? best_time_lap { get; set; }
        public double? lap_time { get; set; }
        public string gap_first { get; set; }
        public string gap_prev { get; set; }
        /// <summary>
        /// There are ten fixed interval slots, inter_1 to inter_10, and each has a matching
        /// best_inter_ field below. Any slot missing from the payload stays null.
        /// </summary>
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

        public double? best_inter_1 { get; set; }
        public double? best_inter_2 { get; set; }
        public double? best_inter_3 { get; set; }
        public double? best_inter_4 { get; set; }
        public double? best_inter_5 { get; set; }
        public double? best_inter_6 { get; set; }
        public double? best_inter_7 { get; set; }
        public double? best_inter_8 { get; set; }
        public double? best_inter_9 { get; set; }
        public double? best_inter_10 { get; set; }

        public string brand { get; set; }
        public string model { get; set; }
        public string vehicle { get; set; }
        public int? total_pit_time { get; set; }
        public int? total_pit_stop { get; set; }
        public string tires { get; set; }
        public int? status { get; set; }
        public string status_img { get; set; }
        public int? is_last { get; set; }
        public int? ideal_time { get; set; }
        public int? time_accuracy { get; set; }
        public int? pack { get; set; }
    }

    public class PassingObject
    {
        public int data_id { get; set; }
        /// <summary>
        /// Typed as object here but as string in RankingObject, so a numeric or text JSON value
        /// both deserialize without a type error. Code reading it must check what it holds.
        /// </summary>
        public object competitor_id { get; set; }
        public string number { get; set; }
        public int loop_id { get; set; }
        public int stopwatch_index { get; set; }
        public int race_time { get; set; }
        /// <summary>
        /// Kept as long because millisecond epoch values, around 1.7 trillion for recent dates, are
        /// far beyond the int limit of about 2.1 billion.
        /// </summary>
        public long epoch_ms { get; set; }
    }

    public class RaceControlMessageObject
    {
        public int data_id { get; set; }
        public string? msg { get; set; }
        public long epoch_ms { get; set; }
    }

    public class RaceInfoObject
    {
        public int data_id { get; set; }
        public string folder_name { get; set; }
        public string race_name { get; set; }
        public int elapsed_time { get; set; }
        public int elapsed_lap { get; set; }
        public int remaining_time { get; set; }
        public int remaining_lap { get; set; }
        public string race_flag { get; set; }
        /// <summary>
        /// timestamp is untyped like PassingObject.competitor_id. epoch is an int, which fits
        /// seconds since 1970 but would overflow if it held milliseconds.
        /// </summary>
        public object timestamp { get; set; }
        public string folder_id { get; set; }
        public string race_id { get; set; }
        public int epoch { get; set; }
        public int race_type { get; set; }
        public string yellow_turns { get; set; }
    }


    /// <summary>
    /// This is the only class here without data_id. status is a plain int, so if it is missing from
    /// the payload it reads as 0.
    /// </summary>
    public class ErrorObject
    {
        public string? message { get; set; }
        public string name { get; set; }
        public int status { get; set; }
    }

}
