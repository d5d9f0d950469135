// Stand-in for the outside "Statistics" library that Consequences Assist imports: only the curves and
// distributions its callers use, written from those callers.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Statistics
{
    /// <summary>A curve of increasing X values, read by linear interpolation.</summary>
    public class MonotonicCurveIncreasing
    {
        public List<float> X { get; }
        public List<float> Y { get; }

        public MonotonicCurveIncreasing(float[] x, float[] y)
        {
            CheckPoints(x, y.Length);
            X = x.ToList();
            Y = y.ToList();
        }

        internal static void CheckPoints(float[] x, int yCount)
        {
            if (x.Length != yCount) throw new ArgumentException("X and Y must have the same number of values.");
            for (int i = 1; i < x.Length; i++)
                if (x[i] < x[i - 1]) throw new ArgumentException("X values must increase.");
        }

        /// <summary>Linear interpolation between points; the end values hold beyond them.</summary>
        public double GetYfromX(double x)
        {
            if (X.Count == 0) throw new InvalidOperationException("The curve has no points.");
            if (x <= X[0]) return Y[0];
            if (x >= X[X.Count - 1]) return Y[Y.Count - 1];
            int i = 1;
            while (X[i] < x) i++;
            if (X[i] == X[i - 1]) return Y[i];
            return Y[i - 1] + (Y[i] - Y[i - 1]) * (x - X[i - 1]) / (X[i] - X[i - 1]);
        }
    }

    /// <summary>A curve whose Y values are distributions.</summary>
    public class MonotonicCurveUSingle
    {
        public List<float> X { get; }
        public List<ContinuousDistribution> Y { get; }

        public MonotonicCurveUSingle()
        {
            X = new List<float>();
            Y = new List<ContinuousDistribution>();
        }

        public MonotonicCurveUSingle(float[] x, ContinuousDistribution[] y)
        {
            MonotonicCurveIncreasing.CheckPoints(x, y.Length);
            X = x.ToList();
            Y = y.ToList();
        }
    }

    public abstract class ContinuousDistribution
    {
        public abstract double GetCentralTendency();
    }

    /// <summary>No uncertainty: always the one value.</summary>
    public class None : ContinuousDistribution
    {
        private readonly double _value;
        public None() : this(0) { }
        public None(double value) { _value = value; }
        public override double GetCentralTendency() => _value;
    }

    public class Normal : ContinuousDistribution
    {
        private readonly double _mean, _stdev;
        public Normal(double mean, double stdev)
        {
            _mean = mean;
            _stdev = stdev;
        }
        public override double GetCentralTendency() => _mean;
        public double GetStDev() => _stdev;
    }

    public class Triangular : ContinuousDistribution
    {
        private readonly double _min, _max, _mostLikely;
        public Triangular(double min, double max, double mostLikely)
        {
            _min = min;
            _max = max;
            _mostLikely = mostLikely;
        }
        public override double GetCentralTendency() => _mostLikely;
        public double getMin() => _min;
        public double getMax() => _max;
    }

    public class Uniform : ContinuousDistribution
    {
        private readonly double _min, _max;
        public Uniform(double min, double max)
        {
            _min = min;
            _max = max;
        }
        public override double GetCentralTendency() => (_min + _max) / 2;
        public double GetMin() => _min;
        public double GetMax() => _max;
    }

    /// <summary>Rayleigh distribution with scale sigma.</summary>
    public class Rayleigh : ContinuousDistribution
    {
        private readonly double _sigma;
        public Rayleigh(double sigma) { _sigma = sigma; }
        public override double GetCentralTendency() => _sigma * Math.Sqrt(Math.PI / 2);
        /// <summary>The inverse CDF: the value below which a share p of the distribution lies.</summary>
        public double getDistributedVariable(double p) => _sigma * Math.Sqrt(-2 * Math.Log(1 - p));
    }
}
