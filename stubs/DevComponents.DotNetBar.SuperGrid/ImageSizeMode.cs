// Stand-in for DevComponents.DotNetBar.SuperGrid.ImageSizeMode (DevComponents SuperGrid): how an image cell sizes its image.
namespace DevComponents.DotNetBar.SuperGrid
{
    public enum ImageSizeMode
    {
        Normal,
        CenterImage,
        StretchImage,
        Zoom,
    }
}
