/*
 * Implements IRDDataProcessor with empty start and stop hooks and a row handler that returns true
 * without reading the row.
 */
using GaltarioRTD;

namespace DataProcessorVB
{
    public class DataProcessor : IRDDataProcessor
    {
        public DataProcessor()
        {
        }

        public void AppStart()
        {
        }

        public void AppStop()
        {
        }

        public bool ProcessRow( IRDDataRow data )
        {
            return true;
        }
    }
}
