/*
 * Adds driver categorisation flags to a filterable item: platinum, gold, silver, bronze, plus
 * in-car.
 */
namespace BrivoVik.WinFormsControls.Filtering;

public interface IFilterableItemDriverCategorisation : IFilterableItem
{
    bool IsPlatinumDriver { get; }
    bool IsGoldDriver { get; }
    bool IsSilverDriver { get; }
    bool IsBronzeDriver { get; }
    bool IsInCar { get; }
}
