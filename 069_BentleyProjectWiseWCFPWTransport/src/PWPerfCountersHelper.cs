using System;
using System.Diagnostics;

using Bentley.Logging;

namespace Bentley.ProjectWise.WCF.PWTransport
{
    /// <summary>
    /// Class to help instantiate PerformaceCounters.<br></br>
    /// The main usage of this class is to monitor how much time it takes to<br></br>
    /// serialize, deserialize, send and receive messages.
    /// </summary>
    public class PWPerfCountersHelper
    {
        /// <summary>
        /// Name of the category for PerformanceCounter.
        /// </summary>
        public const string PERF_COUNTERS_CATEGORY_NAME = "ProjectWise: WCF Transport test6";
        
        /// <summary>
        /// Name of the SerializationTime PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_SERIALIZATION_TIME = "serialization time";
        /// <summary>
        /// Description of the SerializationTime PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_SERIALIZATION_TIME_DESCRIPTION = "serialization time desc";
        /// <summary>
        /// Name of the SerializationTimeBase PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_SERIALIZATION_TIME_BASE = "serialization time base";
        /// <summary>
        /// Description of the SerializationTimeBase PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_SERIALIZATION_TIME_BASE_DESCRIPTION = "serialization time base desc";
        
        /// <summary>
        /// Name of the DeSerializationTime PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_DESERIALIZATION_TIME = "deserialization time";
        /// <summary>
        /// Description of the DeSerializationTime PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_DESERIALIZATION_TIME_DESCRIPTION = "deserialization time desc";
        /// <summary>
        /// Name of the DeSerializationTimeBase PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_DESERIALIZATION_TIME_BASE = "deserialization time base";
        /// <summary>
        /// Description of the DeSerializationTimeBase PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_DESERIALIZATION_TIME_BASE_DESCRIPTION = "deserialization time base desc";
        
        /// <summary>
        /// Name of the SendTime PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_SEND_TIME = "send time";
        /// <summary>
        /// Description of the SendTime PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_SEND_TIME_DESCRIPTION = "send time desc";
        /// <summary>
        /// Name of the SendTimeBase PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_SEND_TIME_BASE = "send time base";
        /// <summary>
        /// Description of the SendTimeBase PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_SEND_TIME_BASE_DESCRIPTION = "send time base desc";
        
        /// <summary>
        /// Name of the ReceiveTime PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_RECEIVE_TIME = "receive time";
        /// <summary>
        /// Description of the ReceiveTime PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_RECEIVE_TIME_DESCRIPTION = "receive time desc";
        /// <summary>
        /// Name of the ReceiveTimeBase PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_RECEIVE_TIME_BASE = "receive time base";
        /// <summary>
        /// Description of the ReceiveTimeBase PerformanceCounter
        /// </summary>
        public const string PERF_COUNTER_RECEIVE_TIME_BASE_DESCRIPTION = "receive time base desc";

        /// <summary>
        /// Name of the ActiveConnection PerformaceCounter
        /// </summary>
        public const string PERF_COUNTER_ACTIVE_CONNECTIONS = "# active connections";
        /// <summary>
        /// Description of the ActiveConnection PerformaceCounter
        /// </summary>
        public const string PERF_COUNTER_ACTIVE_CONNECTIONS_DESCRIPTION = "# active connections desc";


        /// <summary>
        /// collection of counters that will be created
        /// </summary>
        private CounterCreationDataCollection m_counterCollection;


        /// <summary>
        /// object primarily used to track the time consumed in serializing messages
        /// </summary>
        private PWPerformanceCounter m_serializationTime = null;
        public PWPerformanceCounter SerializationTime
        {
            get 
            {
                if (m_serializationTime == null)
                {
                    m_serializationTime = new PWPerformanceCounter(PERF_COUNTERS_CATEGORY_NAME, PERF_COUNTER_SERIALIZATION_TIME, true);
                    m_serializationTime.MachineName = ".";
                }
                return m_serializationTime;
            }
        }

        /// <summary>
        /// base counter for the serialization time
        /// </summary>
        private PWPerformanceCounter m_serializationTimeBase = null;
        public PWPerformanceCounter SerializationTimeBase
        {
            get 
            {
                if (m_serializationTimeBase == null)
                {
                    m_serializationTimeBase = new PWPerformanceCounter(PERF_COUNTERS_CATEGORY_NAME, PERF_COUNTER_SERIALIZATION_TIME_BASE, true);
                    m_serializationTimeBase.MachineName = ".";
                }
                return m_serializationTimeBase;
            }
        }
        
        /// <summary>
        /// object primarily used to track the time consumed in deserializing incoming requests
        /// </summary>
        private PWPerformanceCounter m_deSerializationTime = null;
        public PWPerformanceCounter DeSerializationTime
        {
            get 
            {
                if (m_deSerializationTime == null)
                {
                    m_deSerializationTime = new PWPerformanceCounter(PERF_COUNTERS_CATEGORY_NAME, PERF_COUNTER_DESERIALIZATION_TIME, true);
                    m_deSerializationTime.MachineName = ".";
                }
                return m_deSerializationTime;
            }
        }
        
        /// <summary>
        /// base counter for the deserialization time
        /// </summary>
        private PWPerformanceCounter m_deSerializationTimeBase = null;
        public PWPerformanceCounter DeSerializationTimeBase
        {
            get 
            {
                if (m_deSerializationTimeBase == null)
                {
                    m_deSerializationTimeBase = new PWPerformanceCounter(PERF_COUNTERS_CATEGORY_NAME, PERF_COUNTER_DESERIALIZATION_TIME_BASE, true);
                    m_deSerializationTimeBase.MachineName = ".";
                }
                return m_deSerializationTimeBase;
            }
        }
        
        
        /// <summary>
        /// object primarily used to track the time consumed in sending data
        /// </summary>
        private PWPerformanceCounter m_sendTime = null;
        public PWPerformanceCounter SendTime
        {
            get 
            {
                if (m_sendTime == null)
                {
                    m_sendTime = new PWPerformanceCounter(PERF_COUNTERS_CATEGORY_NAME, PERF_COUNTER_SEND_TIME, true);
                    m_sendTime.MachineName = ".";
                }
                return m_sendTime;
            }
        }
        
        /// <summary>
        /// base counter for the send time
        /// </summary>
        private PWPerformanceCounter m_sendTimeBase = null;
        public PWPerformanceCounter SendTimeBase
        {
            get 
            {
                if (m_sendTimeBase == null)
                {
                    m_sendTimeBase = new PWPerformanceCounter(PERF_COUNTERS_CATEGORY_NAME, PERF_COUNTER_SEND_TIME_BASE, true);
                    m_sendTimeBase.MachineName = ".";
                }
                return m_sendTimeBase;
            }
        }
        
        /// <summary>
        /// object primarily used to track the time consumed in receiving data
        /// </summary>
        private PWPerformanceCounter m_receiveTime = null;
        public PWPerformanceCounter ReceiveTime
        {
            get 
            {
                if (m_receiveTime == null)
                {
                    m_receiveTime = new PWPerformanceCounter(PERF_COUNTERS_CATEGORY_NAME, PERF_COUNTER_RECEIVE_TIME, true);
                    m_receiveTime.MachineName = ".";
                }
                return m_receiveTime;
            }
        }
        
        /// <summary>
        /// base counter for the receive time
        /// </summary>
        private PWPerformanceCounter m_receiveTimeBase = null;
        public PWPerformanceCounter ReceiveTimeBase
        {
            get 
            {
                if (m_receiveTimeBase == null)
                {
                    m_receiveTimeBase = new PWPerformanceCounter(PERF_COUNTERS_CATEGORY_NAME, PERF_COUNTER_RECEIVE_TIME_BASE, true);
                    m_receiveTimeBase.MachineName = ".";
                }
                return m_receiveTimeBase;
            }
        }

        /// <summary>
        /// object primarily used to track the number of active connections
        /// </summary>
        private PWPerformanceCounter m_ActiveConnections = null;
        public PWPerformanceCounter ActiveConnections
        {
            get 
            {
                if (m_ActiveConnections == null)
                {
                    m_ActiveConnections = new PWPerformanceCounter(PERF_COUNTERS_CATEGORY_NAME, PERF_COUNTER_ACTIVE_CONNECTIONS, true);
                    m_ActiveConnections.MachineName = ".";
                }
                return m_ActiveConnections;
            }
        }

        /// <summary>
        /// private constructor; objects are created through the Create methods.
        /// </summary>
        private PWPerfCountersHelper( bool readOnly )
        {
            Initialize();

            SerializationTime.ReadOnly = readOnly;
            SerializationTimeBase.ReadOnly = readOnly;
            DeSerializationTime.ReadOnly = readOnly;
            DeSerializationTimeBase.ReadOnly = readOnly;
            SendTime.ReadOnly = readOnly;
            SendTimeBase.ReadOnly = readOnly;
            ReceiveTime.ReadOnly = readOnly;
            ReceiveTimeBase.ReadOnly = readOnly;
            ActiveConnections.ReadOnly = readOnly;
        }

        /// <summary>
        /// Creates a new object with read-only counters.
        /// </summary>
        /// <returns>new object</returns>
        public static PWPerfCountersHelper Create()
        {
            return new PWPerfCountersHelper( readOnly: true );            
        }

        /// <summary>
        /// Creates a new object whose counters have the given read-only state.
        /// </summary>
        /// <returns>new object</returns>
        internal static PWPerfCountersHelper Create( bool readOnly )
        {
            return new PWPerfCountersHelper( readOnly );            
        }

        private void Add( string counterName, string counterDescription, PerformanceCounterType counterType )
        {
            CounterCreationData perfCounter = 
                new CounterCreationData( counterName, counterDescription, counterType );
            m_counterCollection.Add( perfCounter );
        }

        /// <summary>
        /// Creates a collection of counter will later be used to create<br></br>
        /// performance counters.
        /// </summary>
        internal void Initialize()
        {
            // if category exists no need to create them
            // as they are already there
            if( !PerformanceCounterCategory.Exists( PERF_COUNTERS_CATEGORY_NAME ) )
            {
                try
                {
                    m_counterCollection = new CounterCreationDataCollection();
                    Add( PERF_COUNTER_SERIALIZATION_TIME, PERF_COUNTER_SERIALIZATION_TIME_DESCRIPTION, PerformanceCounterType.AverageTimer32 );
                    Add( PERF_COUNTER_SERIALIZATION_TIME_BASE, PERF_COUNTER_SERIALIZATION_TIME_BASE_DESCRIPTION, PerformanceCounterType.AverageBase );

                    Add( PERF_COUNTER_DESERIALIZATION_TIME, PERF_COUNTER_DESERIALIZATION_TIME_DESCRIPTION, PerformanceCounterType.AverageTimer32 );
                    Add( PERF_COUNTER_DESERIALIZATION_TIME_BASE, PERF_COUNTER_DESERIALIZATION_TIME_BASE_DESCRIPTION, PerformanceCounterType.AverageBase );

                    Add( PERF_COUNTER_SEND_TIME, PERF_COUNTER_SEND_TIME_DESCRIPTION, PerformanceCounterType.AverageTimer32 );
                    Add( PERF_COUNTER_SEND_TIME_BASE, PERF_COUNTER_SEND_TIME_BASE_DESCRIPTION, PerformanceCounterType.AverageBase );

                    Add( PERF_COUNTER_RECEIVE_TIME, PERF_COUNTER_RECEIVE_TIME_DESCRIPTION, PerformanceCounterType.AverageTimer32 );
                    Add( PERF_COUNTER_RECEIVE_TIME_BASE, PERF_COUNTER_RECEIVE_TIME_BASE_DESCRIPTION, PerformanceCounterType.AverageBase );

                    Add( PERF_COUNTER_ACTIVE_CONNECTIONS, PERF_COUNTER_ACTIVE_CONNECTIONS_DESCRIPTION, PerformanceCounterType.NumberOfItems64 );
                    
                    PerformanceCounterCategory.Create( PERF_COUNTERS_CATEGORY_NAME,
                                                       PERF_COUNTERS_CATEGORY_NAME,
                                                       PerformanceCounterCategoryType.Unknown,
                                                       m_counterCollection );
                }
                catch( Exception pathEx )
                {
                    PWModule.Logger.message( (SEVERITY)(-1), string.Format( "Unable to create PerformanceCounterCategory\r\n{0}", 
                                       pathEx.Message))  ;
                }
            }
        }
    }
}
