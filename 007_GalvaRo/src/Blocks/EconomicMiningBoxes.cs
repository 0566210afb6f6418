/*
 * Places non-overlapping boxes, each one bench level high, over a block grid so they cover as many
 * grouped target cells as possible while each box's grade meets the cutoff, with empty cells
 * counted at a fictitious density. Generate snaps every block to integer cells, then for sampled
 * vertical phases builds per-level column sums, scores sampled box positions with a range tree and
 * greedily packs them under four orderings. The best bank per level is kept across phases, and a
 * dynamic program over vertically disjoint banks competes with the best single-phase packing.
 * OptimizeSizes then optionally grows the boxes one cell layer at a time, and the boxes are
 * converted back to world coordinates.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GarmeRen;

namespace GalvaRo.Blocks;

public static class EconomicMiningBoxes
{
    /// <summary>
    /// Integer grid position of a block, counted in whole cells from the smallest block centre on
    /// each axis.
    /// </summary>
    private readonly record struct Cell(int X, int Y, int Z);
    /// <summary>
    /// Footprint spans the half-open ranges [X, X+Width) and [Y, Y+Depth); Z is the bottom cell and
    /// Height the cell count upward.
    /// </summary>
    private readonly record struct Rect(int X, int Y, int Width, int Depth, int Z, int Height)
    {
        /// <summary>
        /// Tests only the horizontal footprint and ignores Z, so callers keep one index per bottom
        /// level; the long casts stop X+Width from overflowing int.
        /// </summary>
        public bool Overlaps(Rect b) => X < (long)b.X + b.Width && b.X < (long)X + Width && Y < (long)b.Y + b.Depth && b.Y < (long)Y + Depth;
    }
    /// <summary>
    /// Target counts target cells, including targets with no input block; the Group fields cover
    /// targets with input data and the Other fields non-target blocks, so Target minus GroupCount
    /// counts data-less targets.
    /// </summary>
    private readonly record struct Stock(long Target, long GroupCount, double GroupTonnes, double GroupMetal, long OtherCount, double OtherTonnes, double OtherMetal)
    {
        public static Stock operator +(Stock a, Stock b) => new(a.Target + b.Target, a.GroupCount + b.GroupCount, a.GroupTonnes + b.GroupTonnes, a.GroupMetal + b.GroupMetal, a.OtherCount + b.OtherCount, a.OtherTonnes + b.OtherTonnes, a.OtherMetal + b.OtherMetal);
    }
    private sealed record Entry(int X, int Y, Stock Value);

    /// <summary>
    /// Two-dimensional k-d tree over level columns that sums the stock inside a rectangle; each
    /// node keeps its bounds and total so fully covered nodes return without descending.
    /// </summary>
    private sealed class RangeTree
    {
        private readonly int x0, y0, x1, y1;
        private readonly Stock total;
        private readonly RangeTree left, right;
        private readonly Entry[] leaf;

        public RangeTree(Entry[] entries)
        {
            // Bounds are inclusive entry coordinates, unlike the half-open query rectangle;
            // entries must be non-empty for Min and Max.
            x0=entries.Min(e=>e.X); x1=entries.Max(e=>e.X); y0=entries.Min(e=>e.Y); y1=entries.Max(e=>e.Y);
            total=entries.Aggregate(new Stock(), (a,e)=>a+e.Value);
            // Nodes with twelve entries or fewer stay leaves and are scanned directly.
            if(entries.Length<=12){leaf=entries;return;}
            // Splits across the wider axis at the median; the ranges copy each half into a new
            // array.
            bool splitX = (long)x1-x0 >= (long)y1-y0;
            Array.Sort(entries, (a,b)=>splitX ? a.X.CompareTo(b.X) : a.Y.CompareTo(b.Y));
            int m=entries.Length/2;
            left=new(entries[..m]); right=new(entries[m..]);
        }
        public Stock Query(Rect r)
        {
            // The node's inclusive range lies wholly outside the half-open rectangle, so it adds
            // nothing.
            if(x1<r.X || x0>=(long)r.X+r.Width || y1<r.Y || y0>=(long)r.Y+r.Depth) return default;
            // The node lies wholly inside, so its precomputed total is returned without visiting
            // entries.
            if(x0>=r.X && x1<(long)r.X+r.Width && y0>=r.Y && y1<(long)r.Y+r.Depth) return total;
            if(leaf!=null){ var s=new Stock(); foreach(var e in leaf) if(e.X>=r.X&&e.X<(long)r.X+r.Width&&e.Y>=r.Y&&e.Y<(long)r.Y+r.Depth) s+=e.Value; return s; }
            return left.Query(r)+right.Query(r);
        }
    }
    /// <summary>
    /// Linked list of chosen banks whose tails are shared between dynamic-programming states, so
    /// extending a choice costs one node.
    /// </summary>
    private sealed record BankChoice(List<Candidate> Boxes, BankChoice Previous);
    private sealed record Candidate(Rect Bounds, Stock Stock, EconomicBoxAmounts Fictitious)
    {
        public long Capacity => (long)Bounds.Width * Bounds.Depth * Bounds.Height;
        /// <summary>
        /// Share of cells that are targets: a 4×4×2 box holding 24 targets gives 0.75.
        /// </summary>
        public double Occupancy => (double)Stock.Target / Capacity;
        /// <summary>
        /// Tonnes include the fictitious tonnes of empty cells while metal comes only from real
        /// blocks, so empty space dilutes the grade.
        /// </summary>
        public double Tonnes => Stock.GroupTonnes + Stock.OtherTonnes + Fictitious.Tonnes;
        public double Metal => Stock.GroupMetal + Stock.OtherMetal;
        /// <summary>
        /// Yields NaN when tonnes are zero; comparing NaN with the cutoff is false, so such boxes
        /// are dropped.
        /// </summary>
        public double Grade => Metal / Tonnes;
    }

    /// <summary>
    /// Spatial hash of footprints on one level, with bins sized as the smallest allowed footprint
    /// so a typical box touches few bins.
    /// </summary>
    private sealed class CollisionIndex(int sizeX,int sizeY)
    {
        private readonly int binX=sizeX, binY=sizeY;
        private readonly Dictionary<(long,long),List<Rect>> bins=new();
        private readonly List<Rect> large=new(), all=new();
        /// <summary>
        /// Inclusive bin range of a rectangle, using floor division so negative coordinates land in
        /// the right bin.
        /// </summary>
        private (long X0,long X1,long Y0,long Y1) Bins(Rect r)=>(Floor(r.X,binX), Floor((long)r.X+r.Width-1,binX), Floor(r.Y,binY), Floor((long)r.Y+r.Depth-1,binY));
        /// <summary>
        /// A query covering more than 4096 bins is checked against every stored rectangle;
        /// otherwise the oversized list plus each touched bin is checked.
        /// </summary>
        public bool Overlaps(Rect r){var b=Bins(r);return (double)(b.X1-b.X0+1)*(b.Y1-b.Y0+1)>4096?all.Any(r.Overlaps):large.Any(r.Overlaps)||Enumerable.Range((int)b.X0,(int)(b.X1-b.X0+1)).Any(x=>Enumerable.Range((int)b.Y0,(int)(b.Y1-b.Y0+1)).Any(y=>bins.TryGetValue((x,y),out var l)&&l.Any(r.Overlaps)));}
        /// <summary>
        /// Every rectangle goes to the full list; oversized ones are kept in their own list rather
        /// than copied into thousands of bins.
        /// </summary>
        public void Add(Rect r){all.Add(r);var b=Bins(r);if((double)(b.X1-b.X0+1)*(b.Y1-b.Y0+1)>4096)large.Add(r);else for(long x=b.X0;x<=b.X1;x++)for(long y=b.Y0;y<=b.Y1;y++){if(!bins.TryGetValue((x,y),out var l))bins[(x,y)]=l=[];l.Add(r);}}
    }

    /// <summary>
    /// Half-open 3D cell box [X,A)×[Y,B)×[Z,C) in long coordinates, so extents cannot overflow int.
    /// </summary>
    private readonly record struct Bounds3(long X,long Y,long Z,long A,long B,long C)
    {
        public static Bounds3 From(Rect r)=>new(r.X,r.Y,r.Z,(long)r.X+r.Width,(long)r.Y+r.Depth,(long)r.Z+r.Height);
        public bool Intersects(Bounds3 b)=>X<b.A&&b.X<A&&Y<b.B&&b.Y<B&&Z<b.C&&b.Z<C;
        public bool Contains(Bounds3 b)=>X<=b.X&&Y<=b.Y&&Z<=b.Z&&A>=b.A&&B>=b.B&&C>=b.C;
        public Bounds3 Union(Bounds3 b)=>new(Math.Min(X,b.X),Math.Min(Y,b.Y),Math.Min(Z,b.Z),Math.Max(A,b.A),Math.Max(B,b.B),Math.Max(C,b.C));
        /// <summary>
        /// Checked so an overflowing volume throws, which the growth step catches to skip that
        /// direction.
        /// </summary>
        public long Capacity=>checked((A-X)*(B-Y)*(C-Z));
        public long Coordinate(int axis)=>axis==0?X:axis==1?Y:Z;
    }
    private sealed record StockPoint(Cell Key,Stock Value){public Bounds3 Bounds=>new(Key.X,Key.Y,Key.Z,Key.X+1L,Key.Y+1L,Key.Z+1L);}
    /// <summary>
    /// Three-dimensional counterpart of the range tree over single cells, used during growth to sum
    /// the stock of a one-cell-thick slab.
    /// </summary>
    private sealed class StockTree
    {
        private readonly Bounds3 bounds;
        private readonly Stock sum;
        private readonly StockPoint[] points;
        private readonly StockTree left,right;
        public StockTree(StockPoint[] data,System.Threading.CancellationToken token)
        {
            // Bounds are the union of unit cell boxes; data must be non-empty, since the first
            // element seeds the union.
            token.ThrowIfCancellationRequested();bounds=data.Skip(1).Aggregate(data[0].Bounds,(a,p)=>a.Union(p.Bounds));sum=data.Aggregate(new Stock(),(a,p)=>a+p.Value);
            if(data.Length<=16){points=data;return;}
            // Splits along the longest extent at the median, preferring X and then Y on ties;
            // leaves hold at most sixteen points.
            int axis=bounds.A-bounds.X>=Math.Max(bounds.B-bounds.Y,bounds.C-bounds.Z)?0:bounds.B-bounds.Y>=bounds.C-bounds.Z?1:2;
            Array.Sort(data,(a,b)=>a.Bounds.Coordinate(axis).CompareTo(b.Bounds.Coordinate(axis)));int m=data.Length/2;left=new(data[..m],token);right=new(data[m..],token);
        }
        public Stock Query(Bounds3 r)
        {
            if(!bounds.Intersects(r))return default;if(r.Contains(bounds))return sum;if(points==null)return left.Query(r)+right.Query(r);
            // At a leaf a point counts only if its unit cell lies fully inside the query.
            var s=new Stock();foreach(var p in points)if(r.Contains(p.Bounds))s+=p.Value;return s;
        }
    }
    /// <summary>
    /// Bounding volume hierarchy over the boxes being grown, used to tell whether a slab or grown
    /// box would run into another box.
    /// </summary>
    private sealed class GrowthCollisions
    {
        private sealed class Node
        {
            /// <summary>
            /// Covers every box in the subtree; after growth it may be larger than needed but never
            /// smaller.
            /// </summary>
            public Bounds3 Bounds;
            public Node Parent, Left, Right;
            public int[] Items;
        }
        /// <summary>
        /// leaves maps each box index to the leaf holding it, so Expand can walk upward without
        /// searching.
        /// </summary>
        private readonly List<Candidate> boxes; private readonly Node root; private readonly Node[] leaves;
        public GrowthCollisions(List<Candidate> boxes,System.Threading.CancellationToken token)
        {
            this.boxes=boxes;leaves=new Node[boxes.Count];
            // Splits indices at the median low corner along the node's longest axis, stopping at
            // eight boxes or fewer.
            Node Build(int[] indices,Node parent)
            {token.ThrowIfCancellationRequested();var n=new Node{Parent=parent};n.Bounds=indices.Skip(1).Aggregate(Bounds3.From(boxes[indices[0]].Bounds),(b,i)=>b.Union(Bounds3.From(boxes[i].Bounds)));
                if(indices.Length<=8){n.Items=indices;foreach(int i in indices)leaves[i]=n;return n;}
                var bb=n.Bounds;int axis=bb.A-bb.X>=Math.Max(bb.B-bb.Y,bb.C-bb.Z)?0:bb.B-bb.Y>=bb.C-bb.Z?1:2;
                Array.Sort(indices,(i,j)=>Bounds3.From(boxes[i].Bounds).Coordinate(axis).CompareTo(Bounds3.From(boxes[j].Bounds).Coordinate(axis)));int m=indices.Length/2;
                n.Left=Build(indices[..m],n);n.Right=Build(indices[m..],n);return n;}
            root=Build([.. Enumerable.Range(0,boxes.Count)],null);
        }
        /// <summary>
        /// Reports whether any box other than except overlaps the bounds with positive volume;
        /// faces that only touch do not count, as the tests are strict.
        /// </summary>
        public bool Intersects(Bounds3 bounds,int except)
        {
            bool Visit(Node n)
            {
                if(!n.Bounds.Intersects(bounds))return false;
                return n.Items!=null?n.Items.Any(i=>i!=except&&Bounds3.From(boxes[i].Bounds).Intersects(bounds)):Visit(n.Left)||Visit(n.Right);
            }
            return Visit(root);
        }
        /// <summary>
        /// Widens the box's leaf and each ancestor; bounds only grow, so the tree stays valid
        /// without rebuilding, though pruning weakens.
        /// </summary>
        public void Expand(int index)
        {var b=Bounds3.From(boxes[index].Bounds);for(var n=leaves[index];n!=null;n=n.Parent)n.Bounds=n.Bounds.Union(b);}
    }
    /// <summary>
    /// Version holds the box's growth count at push time so outdated entries can be dropped.
    /// </summary>
    private sealed record Growth(int Index,int Version,int Direction,Candidate Expanded,double Metal,double Grade);

    /// <summary>
    /// Floor division for positive divisors: Floor(-1,3) and Floor(-3,3) give -1 and Floor(-4,3)
    /// gives -2, where plain division would round toward zero.
    /// </summary>
    private static long Floor(long value,int divisor) => value<0?-((-value+divisor-1)/divisor):value/divisor;
    /// <summary>
    /// Returns every integer in [minimum, maximum] when there are at most limit of them; otherwise
    /// limit evenly spaced values including both ends, and sets limited.
    /// </summary>
    private static int[] Sample(int minimum,int maximum,int limit,ref bool limited)
    {
        if((long)maximum-minimum+1<=limit)return Enumerable.Range(minimum,maximum-minimum+1).ToArray();
        // Sample(1,100,8) gives 1, 15, 29, 43, 58, 72, 86, 100; Distinct drops repeats that
        // rounding can create.
        limited=true;return Enumerable.Range(0,limit).Select(i=>(int)Math.Round(minimum+((double)maximum-minimum)*i/(limit-1))).Distinct().ToArray();
    }

    public static EconomicMiningBoxResult Generate(IReadOnlyList<EconomicBlockInput> input,EconomicBlockResult grouping,double cutoff,EconomicBlockMinimums minimums,EconomicBoxOptions options,System.Threading.CancellationToken token=default,IProgress<int>? progress=null)
    {
        if(input.Count==0 || grouping.Blocks.Count==0)throw new ArgumentException("EmptyResult");
        if(!double.IsFinite(cutoff) || !double.IsFinite(options.FictitiousDensity) || options.FictitiousDensity<=0)throw new ArgumentException("MiningInvalidDensity");
        // Cell size is taken from the first block and the origin from the smallest centre per
        // axis; CellOf then requires every block to match.
        GarmeRen.BlockSolid.RequireAxisAligned(input.Select(i=>i.Block));var first=input[0].Block;
        var size=new[]{first.SizeX,first.SizeY,first.SizeZ};var origin=new[]{input.Min(i=>i.Block.Center.X),input.Min(i=>i.Block.Center.Y),input.Min(i=>i.Block.Center.Z)};
        if(size.Any(s=>!double.IsFinite(s)||s<=0))throw new ArgumentException("MiningGridRequired");
        // Converts a world length to a whole cell count within 1e-6, from 1 to 1,000,000: with
        // cells of 5, 15 gives 3 and 17 throws.
        int Index(double value,int axis){double q=value/size[axis],r=Math.Round(q);if(!double.IsFinite(value)||value<=0||!double.IsFinite(q)||r<1||r>1_000_000||Math.Abs(q-r)>1e-6)throw new ArgumentException("MiningInvalidSize");return (int)r;}
        Cell CellOf(GarmeRen.BlockEntity b)
        {
            double[] c={b.Center.X,b.Center.Y,b.Center.Z},s={b.SizeX,b.SizeY,b.SizeZ};var a=new int[3];
            for(int k=0;k<3;k++){double q=(c[k]-origin[k])/size[k],r=Math.Round(q);
                // Block size must match within a relative 1e-7 and the centre must sit on a grid
                // point; the 2,000,000 margin from the int limits leaves room to subtract offsets
                // and add widths of up to 1,000,000 cells.
                if(!double.IsFinite(q)||Math.Abs(s[k]-size[k])>size[k]*1e-7||r<int.MinValue+2_000_000||r>int.MaxValue-2_000_000||Math.Abs(c[k]-(origin[k]+r*size[k]))>Math.Max(size[k]*1e-6,Math.Abs(c[k])*2e-15)) throw new ArgumentException("MiningGridRequired");
                a[k]=(int)r;}
            return new(a[0],a[1],a[2]);
        }
        // Rejects a cell size so small next to the origin that adding it leaves the value
        // unchanged, since grid positions could not be told apart.
        if(Enumerable.Range(0,3).Any(a=>origin[a]+size[a]==origin[a]))throw new ArgumentException("MiningGridRequired");
        int minimumX=Index(options.MinimumX,0),minimumY=Index(options.MinimumY,1);
        int nz=Index(options.Height,2);
        if(minimumX<minimums.X||minimumY<minimums.Y||nz<minimums.Z)throw new ArgumentException("MiningBelowMinimum");
        var cells=new Dictionary<Cell,EconomicBlockInput>();
        foreach(var item in input){token.ThrowIfCancellationRequested();
            if(!double.IsFinite(item.Tonnes)||item.Tonnes<=0||!double.IsFinite(item.Grade)||!double.IsFinite(item.Tonnes*item.Grade)) throw new ArgumentException("InvalidWeight");
            if(!cells.TryAdd(CellOf(item.Block),item)) throw new ArgumentException("DuplicateBlocks");
        }
        var targets=grouping.Blocks.Select(CellOf).ToHashSet();
        var synthetic=grouping.CreatedWaste.Select(i=>CellOf(i.Block)).ToHashSet();
        if(!double.IsFinite(input.Sum(i=>i.Tonnes)) || !double.IsFinite(input.Sum(i=>i.Tonnes*i.Grade))) throw new ArgumentException("InvalidWeight");
        // Every target must be either an input block or a created-waste cell.
        if(targets.Any(k=>!cells.ContainsKey(k)&&!synthetic.Contains(k)))throw new ArgumentException("MiningGridRequired");
        // A maximum of zero means the full input extent on that axis, but never less than the
        // minimum.
        int maximumX=options.MaximumX==0?Math.Max(minimumX,checked(cells.Keys.Max(k=>k.X)-cells.Keys.Min(k=>k.X)+1)):Index(options.MaximumX,0);
        int maximumY=options.MaximumY==0?Math.Max(minimumY,checked(cells.Keys.Max(k=>k.Y)-cells.Keys.Min(k=>k.Y)+1)):Index(options.MaximumY,1);
        if(maximumX<minimumX||maximumY<minimumY||maximumX>1_000_000||maximumY>1_000_000)throw new ArgumentException("MiningInvalidSize");
        if((double)maximumX*maximumY*nz>(double)long.MaxValue/4)throw new ArgumentException("MiningInvalidSize");
        // Tonnes given to each empty cell, density times cell volume: 2.7 × 5 × 5 × 5 = 337.5.
        double fictWeight=options.FictitiousDensity*size[0]*size[1]*size[2];
        if(!double.IsFinite(fictWeight)||fictWeight<=0||!double.IsFinite(fictWeight*maximumX*maximumY*nz))throw new ArgumentException("MiningInvalidDensity");
        // Set whenever any search space is thinned by sampling or a budget; returned as
        // SearchLimited.
        bool sampled=false;
        // Up to eight widths and depths and sixteen vertical phases, each phase shifting where
        // bench levels start.
        int[] xs=Sample(minimumX,maximumX,8,ref sampled), ys=Sample(minimumY,maximumY,8,ref sampled), phases=Sample(0,nz-1,16,ref sampled);
        var orderedTargets=targets.OrderBy(k=>k.Z).ThenBy(k=>k.X).ThenBy(k=>k.Y).ToArray();
        var all=new List<Candidate>();long bestTarget=-1;double bestDensity=double.NegativeInfinity;int bestPhase=0;
        var banksByLevel=new Dictionary<int,List<Candidate>>();
        const int phaseBudget=200_000;
        for(int pi=0;pi<phases.Length;pi++)
        {
            token.ThrowIfCancellationRequested();int phase=phases[pi];
            // Level index of each cell for this phase: with nz 3 and phase 1, Z 1 to 3 fall in
            // level 0 and Z 0 in level -1.
            var levels=cells.GroupBy(p=>Floor((long)p.Key.Z-phase,nz)).ToDictionary(g=>g.Key,g=>g.ToArray());
            var phaseZ=orderedTargets.GroupBy(k=>Floor((long)k.Z-phase,nz)).ToArray();
            var candidates=new List<Candidate>();
            // Per-level candidate cap of 200,000 divided by the number of levels holding targets,
            // clamped to 64–20,000: 25 levels give 8,000.
            int perPhase=Math.Max(64,Math.Min(20000,phaseBudget/phaseZ.Length));
            foreach(var level in phaseZ)
            {
                token.ThrowIfCancellationRequested();
                var stockPoints=new Dictionary<(int,int),Stock>();
                if(levels.TryGetValue(level.Key,out var blocks)) foreach(var p in blocks)
                {var k=p.Key;bool g=targets.Contains(k);var i=p.Value;
                 var s=new Stock(g?1:0,g?1:0,g?i.Tonnes:0,g?i.Tonnes*i.Grade:0,g?0:1,g?0:i.Tonnes,g?0:i.Tonnes*i.Grade);
                 stockPoints[(k.X,k.Y)]=stockPoints.GetValueOrDefault((k.X,k.Y))+s;}
                // Targets without an input block add only to Target, so they count toward coverage
                // but bring no tonnes or metal.
                foreach(var t in level) if(!cells.ContainsKey(t)) stockPoints[(t.X,t.Y)]=stockPoints.GetValueOrDefault((t.X,t.Y))+new Stock(1,0,0,0,0,0,0);
                var xTree=new RangeTree(stockPoints.Select(p=>new Entry(p.Key.Item1,p.Key.Item2,p.Value)).ToArray());
                var seeds=level.ToArray();var seen=new HashSet<Rect>();int seenCount=0;
                foreach(int width in xs)foreach(int depth in ys)
                {
                    // Offsets place the seed cell at sampled positions inside the box, up to eight
                    // along each axis.
                    int[] starts=Sample(0,width-1,8,ref sampled), stops=Sample(0,depth-1,8,ref sampled);
                    // Seeds per size and offset pair, sized so a level roughly fits perPhase; with
                    // at least two, the first and last targets of the level are included.
                    int seedBudget=Math.Max(1,perPhase/(xs.Length*ys.Length*starts.Length*stops.Length));
                    foreach(int si in Sample(0,seeds.Length-1,Math.Max(2,seedBudget),ref sampled))
                    foreach(int xo in starts)foreach(int yo in stops)
                    {
                        // Once the level's cap is reached the innermost loop stops and the search
                        // is marked limited.
                        token.ThrowIfCancellationRequested();if(seenCount>=perPhase){sampled=true;break;}
                        // Every box on a level starts at phase plus level times nz and is nz cells
                        // high, so boxes of one level share Z.
                        var seed=seeds[si];var b=new Rect(seed.X-xo,seed.Y-yo,width,depth,checked((int)(phase+level.Key*nz)),nz);
                        // Rectangles reached from different seeds or offsets are scored only once.
                        if(!seen.Add(b))continue;seenCount++;var occupied=xTree.Query(b);
                        // Empty cells, including targets without an input block, are filled at
                        // fictitious weight with no metal.
                        long free=(long)width*depth*nz-occupied.GroupCount-occupied.OtherCount;
                        var fict=new EconomicBoxAmounts(free,free*fictWeight,0);
                        var c=new Candidate(b,occupied,fict);
                        // Keeps boxes holding at least one target whose diluted grade meets the
                        // cutoff.
                        if(occupied.Target>0 && c.Grade>=cutoff && double.IsFinite(c.Tonnes) && double.IsFinite(c.Metal)) candidates.Add(c);
                    }
                }
            }
            // Four greedy orderings: occupancy then grade; whether occupancy reaches 0.9, then
            // grade; and occupancy then target count with positions ascending or descending.
            for(int key=0;key<4;key++)
            {
                token.ThrowIfCancellationRequested();
                var eps=key switch{
                    0=>candidates.OrderByDescending(c=>c.Occupancy).ThenByDescending(c=>c.Grade),
                    1=>candidates.OrderByDescending(c=>c.Occupancy>=0.9).ThenByDescending(c=>c.Grade),
                    2=>candidates.OrderByDescending(c=>c.Occupancy).ThenByDescending(c=>c.Stock.Target).ThenBy(c=>c.Bounds.X).ThenBy(c=>c.Bounds.Y),
                    _=>candidates.OrderByDescending(c=>c.Occupancy).ThenByDescending(c=>c.Stock.Target).ThenByDescending(c=>c.Bounds.X).ThenByDescending(c=>c.Bounds.Y)};
                var occupied=new Dictionary<int,CollisionIndex>();var picked=new List<Candidate>();long target=0;double tonnes=0,metal=0;
                // Fixed tie-breakers make the order deterministic; a candidate is accepted only if
                // its footprint misses every accepted box with the same bottom Z.
                foreach(var c in eps.ThenByDescending(c=>c.Stock.Target).ThenBy(c=>c.Bounds.Z).ThenBy(c=>c.Bounds.X).ThenBy(c=>c.Bounds.Y).ThenBy(c=>c.Bounds.Width).ThenBy(c=>c.Bounds.Depth))
                {token.ThrowIfCancellationRequested();if(!occupied.TryGetValue(c.Bounds.Z,out var index))occupied[c.Bounds.Z]=index=new(minimumX,minimumY);if(!index.Overlaps(c.Bounds)){index.Add(c.Bounds);picked.Add(c);target+=c.Stock.Target;tonnes+=c.Tonnes;metal+=c.Metal;}}
                double density=tonnes>0?metal/tonnes:0;
                foreach(var level in picked.GroupBy(c=>c.Bounds.Z))
                {
                    var group=level.ToList();
                    if(banksByLevel.TryGetValue(level.Key,out var kept))
                    {
                        // For each level a packing replaces the stored bank if it has more
                        // targets, or as many at a strictly higher grade.
                        if(group.Sum(c=>c.Stock.Target)<kept.Sum(c=>c.Stock.Target))continue;
                        if(group.Sum(c=>c.Stock.Target)==kept.Sum(c=>c.Stock.Target)&&!(group.Sum(c=>c.Metal)/group.Sum(c=>c.Tonnes)>kept.Sum(c=>c.Metal)/kept.Sum(c=>c.Tonnes)))continue;
                    }
                    banksByLevel[level.Key]=group;
                }
                // The best single-phase packing, by targets and then grade, is kept as a fallback
                // against the level combination below.
                if(target>bestTarget||(target==bestTarget&&density>bestDensity)){all=picked;bestTarget=target;bestDensity=density;bestPhase=phase;}
            }
            progress?.Report((pi+1)*(options.OptimizeFinalSizes?85:100)/phases.Length);
        }
        // Banks sorted by bottom Z; each spans [Z, Z+nz), and banks from different phases may
        // overlap vertically.
        var banks=banksByLevel.OrderBy(p=>p.Key).ToArray();
        (long Target,double Tonnes,double Metal,BankChoice Chain)[] previous=new (long,double,double,BankChoice)[banks.Length+1];
        // The binary search counts earlier banks ending at or below this bank's bottom: with nz 3
        // and bottoms 0, 2, 3, 5, the bank at 5 can join the best choice among the banks at 0 and
        // 2.
        for(int i=0;i<banks.Length;i++){token.ThrowIfCancellationRequested();int index=0,end=i;while(index<end){int middle=(index+end)/2;if((long)banks[middle].Key+nz<=banks[i].Key)index=middle+1;else end=middle;}
            // previous[k] holds the best choice among the first k banks, by targets then grade;
            // each bank is either added to its best compatible prefix or skipped.
            var without=previous[index];var group=banks[i].Value;var taken=(without.Target+group.Sum(c=>c.Stock.Target),without.Tonnes+group.Sum(c=>c.Tonnes),without.Metal+group.Sum(c=>c.Metal),new BankChoice(group,without.Chain));var unused=previous[i];previous[i+1]=taken.Item1>unused.Item1||(taken.Item1==unused.Item1&&taken.Item3/taken.Item2>(unused.Item2>0?unused.Item3/unused.Item2:0))?taken:unused;}
        var best=previous[^1];
        // The level combination wins only with more targets, or equal targets at a higher grade.
        if(best.Target>bestTarget||(best.Target==bestTarget&&best.Tonnes>0&&best.Metal/best.Tonnes>bestDensity))
        {
            all=new();for(var chain=best.Chain;chain!=null;chain=chain.Previous)all.AddRange(chain.Boxes);bestTarget=best.Target;
        }all=all.OrderBy(c=>c.Bounds.Z).ThenBy(c=>c.Bounds.X).ThenBy(c=>c.Bounds.Y).ToList();
        // Lower face of each box in world units before growth, half a cell below the centre of its
        // bottom cell.
        var initialLevels=all.Select(c=>origin[2]+(c.Bounds.Z-0.5)*size[2]).ToArray();
        int steps=0;
        if(options.OptimizeFinalSizes && all.Count>0)steps=OptimizeSizes(all,cells,targets,fictWeight,cutoff,token,progress);
        // Growth changes bounds and stock, so covered targets are recounted afterwards.
        bestTarget=all.Sum(c=>c.Stock.Target);
        // Boxes are numbered from 1 in sorted order, with corners converted back to world faces.
        var boxes=all.Select((c,i)=>{var r=c.Bounds;return new EconomicMiningBox(i+1,new(origin[0]+(r.X-.5)*size[0],origin[1]+(r.Y-.5)*size[1],origin[2]+(r.Z-.5)*size[2]),new(origin[0]+(r.X+r.Width-.5)*size[0],origin[1]+(r.Y+r.Depth-.5)*size[1],origin[2]+(r.Z+r.Height-.5)*size[2]),c.Stock.Target,new(c.Stock.GroupCount,c.Stock.GroupTonnes,c.Stock.GroupMetal),new(c.Stock.OtherCount,c.Stock.OtherTonnes,c.Stock.OtherMetal),c.Fictitious){InitialLevelZ=initialLevels[i]};}).ToList();
        var underlying=cells.Where(p=>targets.Contains(p.Key)).Select(p=>p.Value).ToArray();
        var produced=boxes.Aggregate(new EconomicBoxAmounts(0,0,0),(a,b)=>a+b.Grouped);
        // Targets with no input block that no box covers; they enter the uncovered tonnes at
        // fictitious weight.
        long targetWaste=targets.Count-underlying.Length-(Math.Max(0,bestTarget)-produced.Blocks);
        var waste=new EconomicBoxAmounts(targets.Count-Math.Max(0,bestTarget),underlying.Sum(i=>i.Tonnes)-produced.Tonnes+targetWaste*fictWeight,underlying.Sum(i=>i.Tonnes*i.Grade)-produced.Metal);
        // When every target is covered, residues of floating-point subtraction are cleared.
        if(waste.Blocks==0)waste=new EconomicBoxAmounts(0,0,0);
        token.ThrowIfCancellationRequested();progress?.Report(100);
        // Without boxes the level origin falls back to the bottom of the best phase.
        return new EconomicMiningBoxResult(boxes,targets.Count,Math.Max(0,bestTarget),waste,(initialLevels.Length>0?initialLevels.Min():origin[2]+(bestPhase-0.5)*size[2]),nz*size[2],sampled){LevelOriginsZ=initialLevels.Distinct().Order().ToArray(),OptimizationSteps=steps,FinalSizesOptimized=options.OptimizeFinalSizes};
    }

    /// <summary>
    /// Grows boxes in place one cell layer at a time and returns the number of accepted growths.
    /// </summary>
    private static int OptimizeSizes(List<Candidate> boxes,Dictionary<Cell,EconomicBlockInput> cells,HashSet<Cell> targets,double fictWeight,double cutoff,System.Threading.CancellationToken token,IProgress<int>? progress)
    {
        var stockPoints=new List<StockPoint>(cells.Count+targets.Count);
        foreach(var(k,i)in cells){token.ThrowIfCancellationRequested();bool g=targets.Contains(k);stockPoints.Add(new(k,new(g?1:0,g?1:0,g?i.Tonnes:0,g?i.Tonnes*i.Grade:0,g?0:1,g?0:i.Tonnes,g?0:i.Tonnes*i.Grade)));}
        foreach(var k in targets)if(!cells.ContainsKey(k))stockPoints.Add(new(k,new(1,0,0,0,0,0,0)));
        var stock=new StockTree(stockPoints.ToArray(),token);var collision=new GrowthCollisions(boxes,token);var versions=new int[boxes.Count];
        // Min-priority queue, so keys are negated to pop the slab with the most metal first, then
        // the highest density; index and direction break ties.
        var queue=new PriorityQueue<Growth,(double,double,int,int)>();
        void Push(int index)
        {
            // Directions 0 to 5 grow down, up, to lower X, higher X, lower Y and higher Y;
            // adjacent is the one-cell-thick slab being added.
            for(int direction=0;direction<6;direction++)
            {token.ThrowIfCancellationRequested();var old=boxes[index];var b=old.Bounds;
                Rect expanded,adjacent;
                checked
                {try{switch(direction){
                    case 0:expanded=b with{Z=b.Z-1,Height=b.Height+1};adjacent=b with{Z=b.Z-1,Height=1};break;
                    case 1:expanded=b with{Height=b.Height+1};adjacent=b with{Z=b.Z+b.Height,Height=1};break;
                    case 2:expanded=b with{X=b.X-1,Width=b.Width+1};adjacent=b with{X=b.X-1,Width=1};break;
                    case 3:expanded=b with{Width=b.Width+1};adjacent=b with{X=b.X+b.Width,Width=1};break;
                    case 4:expanded=b with{Y=b.Y-1,Depth=b.Depth+1};adjacent=b with{Y=b.Y-1,Depth=1};break;
                    default:expanded=b with{Depth=b.Depth+1};adjacent=b with{Y=b.Y+b.Depth,Depth=1};break;}
                    // Checked arithmetic skips any direction whose coordinates or volume would
                    // overflow.
                    long capacity=Bounds3.From(expanded).Capacity;}catch(OverflowException){continue;}}
                var ab=Bounds3.From(adjacent);var added=stock.Query(ab);var metal=added.GroupMetal+added.OtherMetal;
                if(metal<=0||!double.IsFinite(metal))continue;
                long freeCount=ab.Capacity-added.GroupCount-added.OtherCount;
                var fict=new EconomicBoxAmounts(freeCount,freeCount*fictWeight,0);
                double tonnes=added.GroupTonnes+added.OtherTonnes+fict.Tonnes,density=metal/tonnes;
                // The slab's own grade must exceed the cutoff and it must not touch another box;
                // as the box already meets the cutoff, the grown box still does.
                if(!double.IsFinite(tonnes)||!double.IsFinite(density)||density<=cutoff||collision.Intersects(ab,index))continue;
                var expandedCandidate=new Candidate(expanded,old.Stock+added,old.Fictitious+fict);
                if(!double.IsFinite(expandedCandidate.Tonnes)||!double.IsFinite(expandedCandidate.Metal))continue;
                queue.Enqueue(new Growth(index,versions[index],direction,expandedCandidate,metal,density),(-metal,-density,index,direction));
            }
        }
        // Seeds the queue with every possible growth of every box.
        for(int i=0;i<boxes.Count;i++)Push(i);int changed=0,reported=85;
        while(queue.TryDequeue(out var growth,out _))
        {
            // Drops entries made before the box last grew, and growths now blocked by a neighbour
            // that has grown since.
            token.ThrowIfCancellationRequested();if(versions[growth.Index]!=growth.Version||collision.Intersects(Bounds3.From(growth.Expanded.Bounds),growth.Index))continue;
            // Bumping the version invalidates the box's other queued entries; fresh growths are
            // then queued from its new shape.
            boxes[growth.Index]=growth.Expanded;versions[growth.Index]++;changed++;collision.Expand(growth.Index);Push(growth.Index);
            // Growth progress fills 85 to 99 percent in proportion to accepted growths per cell.
            int percent=85+(int)Math.Min(14L,changed*14L/cells.Count);if(percent!=reported){progress?.Report(percent);reported=percent;}
        }
        return changed;
    }
}
