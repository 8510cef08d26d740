namespace LANTAVIA.Entities
{
    /// <summary>
    /// Finished product of a pick job. It has no Clone, so copies of the job share these instances.
    /// </summary>
    public class cls_VALLATRO_BatchPickJobFinProd
    {
        //Fields of Batch Pick Job Finished Goods. Ref: LANTAVIA_VALLATRO_BatchPickJobFinProd
        public long ID { get; set; } = 0;
        public long BatchPickJobID { get; set; } = 0;
        public long ProductID { get; set; } = 0;
        public long ProdAltUOMID { get; set; } = 0;
        public double PickQty { get; set; } = 0;
        public double SOHPickQty { get; set; } = 0;
    }
}
