/*
 * Implements IRDDataProcessor with empty start and stop hooks and a row handler that returns true
 * for every row without reading it.
 */
using GaltarioRTD;


namespace DataProcessorCS
{
    /// <summary>
    /// Members are implemented explicitly, so callers reach them only through an IRDDataProcessor
    /// reference.
    /// </summary>
    public class DataProcessor : IRDDataProcessor
    {
        void IRDDataProcessor.AppStart()
        {
        }

        void IRDDataProcessor.AppStop()
        {
        }

        bool IRDDataProcessor.ProcessRow(IRDDataRow data)
        {
            return true;
        }
    }
}
