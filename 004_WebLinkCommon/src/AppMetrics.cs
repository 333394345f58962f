/*
 * Records application metrics with App.Metrics and renders them as Prometheus plain text, but only
 * in cloud mode. One shared instance comes from WebLinkAppMetrics. Callers build option objects
 * with the Create methods and pass them to Time or the Update methods, which tag every sample with
 * the app name and host instance id. Outside cloud mode no metrics root is built, the Create
 * methods return null, and Time and the Update methods return without recording.
 * GetFormattedPrometheusString writes a snapshot of everything recorded into a stream.
 */
using App.Metrics;
using App.Metrics.Counter;
using App.Metrics.Formatters;
using App.Metrics.Formatters.Prometheus;
using App.Metrics.Gauge;
using App.Metrics.Histogram;
using App.Metrics.ReservoirSampling;
using App.Metrics.ReservoirSampling.Uniform;
using App.Metrics.Timer;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using WLConfigUtility;

namespace WebLinkCommon
{

    public class AppMetrics
    {
        // Dependency to App.Metrics.Abstractions NuGet pkg
        private readonly IMetricsRoot metricsRoot;
        /// <summary>
        /// Incremented with Interlocked so concurrent recordings do not lose counts.
        /// </summary>
        private int counter;
        /// <summary>
        /// Tags shared by all instances: app is weblink and instanceId is the EC2 instance id. They
        /// are set only by the cloud-mode constructor.
        /// </summary>
        private static MetricTags WebLinkAppMetricsTags;
        private static AppMetrics webLinkAppMetrics = null;
        /// <summary>
        /// Holds one sampling reservoir per metric name, shared by the timer and histogram options
        /// of that name, and guarded by locking the dictionary itself.
        /// </summary>
        private Dictionary<string, DefaultAlgorithmRReservoir> defaultUniformReservoirDict = new Dictionary<string, DefaultAlgorithmRReservoir>();

        public AppMetrics(MetricsOptions options)
        {
            // Builds the root with Prometheus plain-text output only in cloud mode; otherwise
            // metricsRoot stays null and the tags stay unset.
            if (WLConfigHelper.CloudMode)
            {
                metricsRoot = new MetricsBuilder()
                    .OutputMetrics.AsPrometheusPlainText()       // Dependency to App.Metrics.Formatters.Prometheus package
                    .Build();

                List<String> ms_TagKeys = new List<String> { "app", "instanceId" };
                List<String> ms_TagVals = new List<String> { "weblink", CloudAppMetricsHelper.GetEC2InstanceId() };
                WebLinkAppMetricsTags = new MetricTags(ms_TagKeys.ToArray(), ms_TagVals.ToArray());
            }
        }

        public static AppMetrics WebLinkAppMetrics
        {
            get
            {
                // Created lazily on first access and then reused for the life of the process.
                if (webLinkAppMetrics == null)
                {
                    var options = new MetricsOptions()
                    {
                        ReportingEnabled = true,
                        Enabled = true,
                        DefaultContextLabel = "weblink"
                    };
                    options.AddAppTag("weblink");

                    webLinkAppMetrics = new AppMetrics(options);
                }
                return webLinkAppMetrics;
            }
        }

        public async Task GetFormattedPrometheusString(MemoryStream stream)
        {
            // Takes one snapshot so every formatter writes the same set of values; in cloud mode
            // the only formatter is the Prometheus text one. This needs metricsRoot, which exists
            // only in cloud mode.
            MetricsDataValueSource snapshot = metricsRoot.Snapshot.Get();

            foreach (IMetricsOutputFormatter formatter in metricsRoot.OutputMetricsFormatters)
            {
                await formatter.WriteAsync(stream, snapshot);
            }
        }

        /// <summary>
        /// Attempts to create a timer with the defined options
        /// </summary>
        /// <param name="timer">The configured timer options</param>
        /// <returns>The started timer context, or null when not running in cloud mode</returns>
        public TimerContext? Time(TimerOptions timer)
        {
            if (!WLConfigHelper.CloudMode)
            {
                return null;
            }

            Interlocked.Increment(ref counter);
            // The returned context measures from now until it is disposed, at which point
            // App.Metrics records the elapsed time under the shared tags.
            var timerContext = metricsRoot.Measure.Timer.Time(timer, WebLinkAppMetricsTags);
            return timerContext;
        }

        /// <summary>
        /// Creates a <see cref="TimerOptions"/>
        /// </summary>
        /// <param name="name"></param>
        /// <param name="measurementUnit"></param>
        /// <param name="durationUnit"></param>
        /// <param name="rateUnit"></param>
        /// <returns></returns>
        public TimerOptions CreateTimer(string name, Unit measurementUnit, TimeUnit durationUnit, TimeUnit rateUnit)
        {
            if (!WLConfigHelper.CloudMode)
            {
                return null;
            }

            var options = new TimerOptions
            {
                Name = name,
                MeasurementUnit = measurementUnit,
                DurationUnit = durationUnit,
                RateUnit = rateUnit
            };

            // The reservoir is created once per name and kept, so calling CreateTimer twice with
            // the same name reuses the first reservoir.
            lock (defaultUniformReservoirDict)
            {
                if (!(defaultUniformReservoirDict.ContainsKey(name)))
                {
                    defaultUniformReservoirDict.Add(name, new DefaultAlgorithmRReservoir());
                }
            }

            // The factory looks up the stored reservoir rather than making a new one, so every
            // metric built from these options samples into the same reservoir for that name.
            options.Reservoir = () => { lock (defaultUniformReservoirDict) { return defaultUniformReservoirDict[name]; } };

            return options;
        }

        public void UpdateCounter(CounterOptions options, long value = 1L)
        {
            if (!WLConfigHelper.CloudMode)
            {
                return;
            }

            Interlocked.Increment(ref counter);
            // value defaults to 1, so a plain call adds one to the counter.
            metricsRoot.Measure.Counter.Increment(options, WebLinkAppMetricsTags, value);
        }

        public CounterOptions CreateCounterOptions(string name, string unit)
        {
            if (!WLConfigHelper.CloudMode)
            {
                return null;
            }

            var options = new CounterOptions
            {
                Name = name,
                MeasurementUnit = Unit.Custom(unit)
            };

            return options;
        }

        public void UpdateHistogram(HistogramOptions options, long value)
        {
            if (!WLConfigHelper.CloudMode)
            {
                return;
            }

            Interlocked.Increment(ref counter);
            metricsRoot.Measure.Histogram.Update(options, WebLinkAppMetricsTags, value);
        }

        public HistogramOptions CreateHistogramOptions(string name, string unit)
        {
            if (!WLConfigHelper.CloudMode)
            {
                return null;
            }
            var options = new HistogramOptions()
            {
                Name = name,
                MeasurementUnit = Unit.Custom(unit)
            };

            // Shares the dictionary with CreateTimer, so a histogram and a timer given the same
            // name sample into one reservoir.
            lock (defaultUniformReservoirDict)
            {
                if (!(defaultUniformReservoirDict.ContainsKey(name)))
                {
                    defaultUniformReservoirDict.Add(name, new DefaultAlgorithmRReservoir());
                }
            }

            options.Reservoir = () => { lock (defaultUniformReservoirDict) { return defaultUniformReservoirDict[name]; } };

            return options;
        }

        public void UpdateGauge(GaugeOptions options, double value)
        {
            if (!WLConfigHelper.CloudMode)
            {
                return;
            }

            // Each set is logged at debug level; the gauge then holds this value until the next
            // set.
            Logger.WriteLogEntry($"Setting gauge {options.Name} to {value}", WLLogLevel.DEBUG);
            metricsRoot.Measure.Gauge.SetValue(options, WebLinkAppMetricsTags, value);
        }

        public GaugeOptions CreateGaugeOptions(string name, Unit unit)
        {
            if (!WLConfigHelper.CloudMode)
            {
                return null;
            }

            var options = new GaugeOptions
            {
                Name = name,
                MeasurementUnit = unit
            };

            return options;
        }
    }

    public class CloudAppMetricsHelper
    {
        public static string GetEC2InstanceId()
        {
            if (WLConfigHelper.CloudMode)
            {
                // Reads the instance id from the EC2 instance metadata service through the AWS
                // SDK; outside cloud mode it returns an empty string without calling it.
                return Amazon.Util.EC2InstanceMetadata.InstanceId;
            }
            return "";
        }
    }
}
