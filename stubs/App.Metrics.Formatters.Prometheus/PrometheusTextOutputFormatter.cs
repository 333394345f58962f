// Small replacement for App.Metrics.Formatters.Prometheus 3.x (not served by NuGet for App.Metrics 3.x): writes a snapshot in the Prometheus text exposition format.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using App.Metrics.Formatters.Prometheus;

namespace App.Metrics
{
    public static class MetricsPrometheusFormatterBuilder
    {
        /// <summary>
        /// Adds the Prometheus text formatter to the metrics' output formatters.
        /// </summary>
        public static IMetricsBuilder AsPrometheusPlainText(this IMetricsOutputFormattingBuilder builder)
        {
            return builder.Using(new MetricsPrometheusTextOutputFormatter());
        }
    }
}

namespace App.Metrics.Formatters.Prometheus
{
    /// <summary>
    /// Writes counters and gauges as such, meters as counters of their count, and histograms and
    /// timers as summaries (median, 75th, 95th and 99th percentile, sum and count). Names are
    /// context_name with every character other than a letter, digit or '_' made '_'; tags become
    /// labels.
    /// </summary>
    public class MetricsPrometheusTextOutputFormatter : IMetricsOutputFormatter
    {
        public MetricsMediaTypeValue MediaType
        {
            get { return new MetricsMediaTypeValue("text", "vnd.appmetrics.metrics.prometheus", "v1", "plain"); }
        }

        public MetricFields MetricFields { get; set; }

        public Task WriteAsync(Stream output, MetricsDataValueSource metricsData, CancellationToken cancellationToken = default(CancellationToken))
        {
            string text = Format(metricsData);
            byte[] bytes = new UTF8Encoding(false).GetBytes(text);
            return output.WriteAsync(bytes, 0, bytes.Length, cancellationToken);
        }

        public static string Format(MetricsDataValueSource metricsData)
        {
            StringBuilder text = new StringBuilder();
            foreach (var context in metricsData.Contexts)
            {
                foreach (var counter in context.Counters)
                {
                    string name = MetricName(context.Context, counter.Name);
                    Header(text, name, "counter");
                    Sample(text, name, counter.Tags, counter.Value.Count);
                }
                foreach (var gauge in context.Gauges)
                {
                    string name = MetricName(context.Context, gauge.Name);
                    Header(text, name, "gauge");
                    Sample(text, name, gauge.Tags, gauge.Value);
                }
                foreach (var meter in context.Meters)
                {
                    string name = MetricName(context.Context, meter.Name);
                    Header(text, name, "counter");
                    Sample(text, name, meter.Tags, meter.Value.Count);
                }
                foreach (var histogram in context.Histograms)
                {
                    Summary(text, MetricName(context.Context, histogram.Name), histogram.Tags, histogram.Value);
                }
                foreach (var timer in context.Timers)
                {
                    Summary(text, MetricName(context.Context, timer.Name), timer.Tags, timer.Value.Histogram);
                }
            }
            return text.ToString();
        }

        private static void Summary(StringBuilder text, string name, MetricTags tags, Histogram.HistogramValue value)
        {
            Header(text, name, "summary");
            Sample(text, name, tags, value.Median, "quantile", "0.5");
            Sample(text, name, tags, value.Percentile75, "quantile", "0.75");
            Sample(text, name, tags, value.Percentile95, "quantile", "0.95");
            Sample(text, name, tags, value.Percentile99, "quantile", "0.99");
            Sample(text, name + "_sum", tags, value.Sum);
            Sample(text, name + "_count", tags, value.Count);
        }

        private static void Header(StringBuilder text, string name, string type)
        {
            text.Append("# TYPE ").Append(name).Append(' ').Append(type).Append('\n');
        }

        private static void Sample(StringBuilder text, string name, MetricTags tags, double value, string extraKey = null, string extraValue = null)
        {
            List<KeyValuePair<string, string>> labels = new List<KeyValuePair<string, string>>();
            if (tags.Keys != null)
            {
                for (int i = 0; i < tags.Keys.Length; i++)
                {
                    labels.Add(new KeyValuePair<string, string>(Sanitize(tags.Keys[i]), tags.Values[i]));
                }
            }
            if (extraKey != null)
            {
                labels.Add(new KeyValuePair<string, string>(extraKey, extraValue));
            }

            text.Append(name);
            if (labels.Count > 0)
            {
                text.Append('{');
                text.Append(string.Join(",", labels.Select(l => l.Key + "=\"" + EscapeLabel(l.Value) + "\"")));
                text.Append('}');
            }
            text.Append(' ').Append(FormatValue(value)).Append('\n');
        }

        private static string FormatValue(double value)
        {
            if (double.IsNaN(value))
            {
                return "NaN";
            }
            if (double.IsPositiveInfinity(value))
            {
                return "+Inf";
            }
            if (double.IsNegativeInfinity(value))
            {
                return "-Inf";
            }
            return value.ToString("R", CultureInfo.InvariantCulture);
        }

        private static string MetricName(string context, string name)
        {
            // A multidimensional metric's name carries its tags after a '|': they are labels here.
            int bar = name.IndexOf('|');
            if (bar >= 0)
            {
                name = name.Substring(0, bar);
            }
            return Sanitize(string.IsNullOrEmpty(context) ? name : context + "_" + name).ToLowerInvariant();
        }

        private static string Sanitize(string name)
        {
            StringBuilder safe = new StringBuilder(name.Length);
            foreach (char c in name)
            {
                safe.Append(char.IsLetterOrDigit(c) && c < 128 ? c : '_');
            }
            if (safe.Length > 0 && char.IsDigit(safe[0]))
            {
                safe.Insert(0, '_');
            }
            return safe.ToString();
        }

        private static string EscapeLabel(string value)
        {
            return (value ?? "").Replace("\\", "\\\\").Replace("\"", "\\\"").Replace("\n", "\\n");
        }
    }
}
