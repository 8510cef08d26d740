namespace LANTAVIA.Entities
{
    /// <summary>
    /// Holds UserFavourites record data.
    /// This class is populated via the database layer.
    /// </summary>
    public class cls_UserFavourite
    {
        /// <summary>
        /// One menu shortcut for a user; SortingPosition orders the user's favourites.
        /// </summary>
        public long ID { get; set; }
        public long UserID { get; set; } = 0;
        public string MenuName { get; set; } = "";
        public int SortingPosition { get; set; }
        public string DisplayText { get; set; } = "";
    }
}
