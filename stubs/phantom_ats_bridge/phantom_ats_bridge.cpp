// Stand-in for the unserved native meshing bridge phantom_ats_bridge, written from the
// declarations in AdaptiveTangentSurfingExporter.vb. It meshes the field with marching
// tetrahedra on a regular grid (every method setting takes this path).
//
// ats_generate_v5 returns 0 and a mesh handle, or nonzero and a UTF-8 message in errorText.
// ats_mesh_counts gives the vertex count (8 floats each: position, normal, UV) and the index
// count. ats_mesh_copy_vertices takes a float count (vertices * 8), ats_mesh_copy_indices an
// index count; both return nonzero when the buffer is too small. ats_release frees the handle.

#include <algorithm>
#include <cmath>
#include <cstdint>
#include <cstdio>
#include <cstring>
#include <exception>
#include <unordered_map>
#include <vector>

#if defined(_WIN32)
#define ATS_API extern "C" __declspec(dllexport)
#else
#define ATS_API extern "C" __attribute__((visibility("default")))
#endif

typedef float (*FieldCallback)(float x, float y, float z, void* context);

// Same field order and types as the exporter's sequential NativeSettings structure.
struct NativeSettings {
    float MinX, MinY, MinZ, MaxX, MaxY, MaxZ;
    float MaxEdge, MinEdge, AngleTolerance;
    int32_t SeamRelaxation, GridResolution, SeedsPerChunk, Threads, MaxHoleEdges;
    float SeedCell;
    int32_t RemeshThin, Method;
};
static_assert(sizeof(NativeSettings) == 68, "NativeSettings must match the managed layout");

struct AtsMesh {
    std::vector<float> vertices;
    std::vector<uint32_t> indices;
};

namespace {

struct Grid {
    int n[3];          // cells per axis
    double min[3], step[3], max[3];
    std::vector<float> values;

    size_t Index(int i, int j, int k) const {
        return (static_cast<size_t>(k) * (n[1] + 1) + j) * (n[0] + 1) + i;
    }
    double Coordinate(int axis, int i) const {
        return i == n[axis] ? max[axis] : min[axis] + i * step[axis];
    }
    float Value(int i, int j, int k) const { return values[Index(i, j, k)]; }
    // Central differences, one-sided at the grid's faces.
    void Gradient(int i, int j, int k, double g[3]) const {
        int p[3] = {i, j, k};
        for (int axis = 0; axis < 3; ++axis) {
            int lo[3] = {i, j, k}, hi[3] = {i, j, k};
            lo[axis] = std::max(0, p[axis] - 1);
            hi[axis] = std::min(n[axis], p[axis] + 1);
            g[axis] = (Value(hi[0], hi[1], hi[2]) - Value(lo[0], lo[1], lo[2])) /
                      ((hi[axis] - lo[axis]) * step[axis]);
        }
    }
};

// The twelve even permutations of the four tetrahedron corners.
const int EvenPermutations[12][4] = {
    {0, 1, 2, 3}, {0, 2, 3, 1}, {0, 3, 1, 2}, {1, 0, 3, 2}, {1, 2, 0, 3}, {1, 3, 2, 0},
    {2, 0, 1, 3}, {2, 1, 3, 0}, {2, 3, 0, 1}, {3, 0, 2, 1}, {3, 1, 0, 2}, {3, 2, 1, 0}};

// Axis orders of the six tetrahedra around each cube's main diagonal, with their parity.
const int AxisOrders[6][3] = {{0, 1, 2}, {1, 2, 0}, {2, 0, 1}, {0, 2, 1}, {2, 1, 0}, {1, 0, 2}};

class Mesher {
public:
    Mesher(const Grid& grid, AtsMesh& mesh) : grid_(grid), mesh_(mesh) {}

    void Run() {
        for (int k = 0; k < grid_.n[2]; ++k)
            for (int j = 0; j < grid_.n[1]; ++j)
                for (int i = 0; i < grid_.n[0]; ++i) Cell(i, j, k);
    }

private:
    const Grid& grid_;
    AtsMesh& mesh_;
    std::unordered_map<uint64_t, uint32_t> edgeVertices_;

    static bool Inside(float value) { return value < 0.0f; }

    void Cell(int i, int j, int k) {
        int corners[8][3];
        int insideCount = 0;
        for (int c = 0; c < 8; ++c) {
            corners[c][0] = i + (c & 1);
            corners[c][1] = j + ((c >> 1) & 1);
            corners[c][2] = k + ((c >> 2) & 1);
            insideCount += Inside(grid_.Value(corners[c][0], corners[c][1], corners[c][2]));
        }
        if (insideCount == 0 || insideCount == 8) return;

        for (int t = 0; t < 6; ++t) {
            const int* order = AxisOrders[t];
            // Kuhn tetrahedra: 0 -> a -> a+b -> 7. Odd axis orders are swapped to positive volume.
            int path[4] = {0, 1 << order[0], (1 << order[0]) | (1 << order[1]), 7};
            if (t >= 3) std::swap(path[2], path[3]);
            const int* tet[4] = {corners[path[0]], corners[path[1]], corners[path[2]], corners[path[3]]};
            Tetrahedron(tet);
        }
    }

    void Tetrahedron(const int* const tet[4]) {
        bool inside[4];
        int count = 0;
        for (int c = 0; c < 4; ++c) {
            inside[c] = Inside(grid_.Value(tet[c][0], tet[c][1], tet[c][2]));
            count += inside[c];
        }
        if (count == 0 || count == 4) return;

        // An even reordering keeps the orientation, so the templates below wind outward.
        const int* p = nullptr;
        for (const auto& candidate : EvenPermutations) {
            bool first = inside[candidate[0]];
            if ((count == 1 && first) || (count == 3 && !first) ||
                (count == 2 && first && inside[candidate[1]])) {
                p = candidate;
                break;
            }
        }
        const int* a = tet[p[0]];
        const int* b = tet[p[1]];
        const int* c = tet[p[2]];
        const int* d = tet[p[3]];

        if (count == 1) {
            Triangle(EdgeVertex(a, b), EdgeVertex(a, c), EdgeVertex(a, d));
        } else if (count == 3) {
            Triangle(EdgeVertex(a, b), EdgeVertex(a, d), EdgeVertex(a, c));
        } else {
            uint32_t q[4] = {EdgeVertex(a, c), EdgeVertex(a, d), EdgeVertex(b, d), EdgeVertex(b, c)};
            // The quad is split along its shorter diagonal.
            if (DistanceSquared(q[0], q[2]) <= DistanceSquared(q[1], q[3])) {
                Triangle(q[0], q[1], q[2]);
                Triangle(q[0], q[2], q[3]);
            } else {
                Triangle(q[0], q[1], q[3]);
                Triangle(q[1], q[2], q[3]);
            }
        }
    }

    void Triangle(uint32_t a, uint32_t b, uint32_t c) {
        mesh_.indices.push_back(a);
        mesh_.indices.push_back(b);
        mesh_.indices.push_back(c);
    }

    float DistanceSquared(uint32_t a, uint32_t b) const {
        float sum = 0.0f;
        for (int axis = 0; axis < 3; ++axis) {
            float delta = mesh_.vertices[a * 8 + axis] - mesh_.vertices[b * 8 + axis];
            sum += delta * delta;
        }
        return sum;
    }

    // One vertex per crossed grid edge, shared by every tetrahedron that uses the edge.
    uint32_t EdgeVertex(const int* p, const int* q) {
        const int* lo = p;
        const int* hi = q;
        if (lo[0] + lo[1] + lo[2] > hi[0] + hi[1] + hi[2]) std::swap(lo, hi);
        uint64_t key = static_cast<uint64_t>(grid_.Index(lo[0], lo[1], lo[2])) * 8 +
                       ((hi[0] - lo[0]) | ((hi[1] - lo[1]) << 1) | ((hi[2] - lo[2]) << 2));
        auto found = edgeVertices_.find(key);
        if (found != edgeVertices_.end()) return found->second;

        const int* in = Inside(grid_.Value(p[0], p[1], p[2])) ? p : q;
        const int* out = in == p ? q : p;
        double vin = grid_.Value(in[0], in[1], in[2]);
        double vout = grid_.Value(out[0], out[1], out[2]);
        // Kept off the grid points so vertices of different edges never share a position.
        double t = std::min(0.999, std::max(0.001, vin / (vin - vout)));

        double position[3], normal[3], gin[3], gout[3], length = 0.0;
        grid_.Gradient(in[0], in[1], in[2], gin);
        grid_.Gradient(out[0], out[1], out[2], gout);
        for (int axis = 0; axis < 3; ++axis) {
            double from = grid_.Coordinate(axis, in[axis]);
            double to = grid_.Coordinate(axis, out[axis]);
            position[axis] = from + t * (to - from);
            normal[axis] = gin[axis] + t * (gout[axis] - gin[axis]);
            length += normal[axis] * normal[axis];
        }
        if (!(length > 1e-24)) {
            // A flat field has no gradient; the edge itself points from inside to outside.
            length = 0.0;
            for (int axis = 0; axis < 3; ++axis) {
                normal[axis] = grid_.Coordinate(axis, out[axis]) - grid_.Coordinate(axis, in[axis]);
                length += normal[axis] * normal[axis];
            }
        }
        length = std::sqrt(length);

        // UV is a planar projection along the normal's dominant axis, scaled by the largest side.
        int dominant = 0;
        for (int axis = 1; axis < 3; ++axis)
            if (std::fabs(normal[axis]) > std::fabs(normal[dominant])) dominant = axis;
        double extent = 0.0;
        for (int axis = 0; axis < 3; ++axis) extent = std::max(extent, grid_.max[axis] - grid_.min[axis]);
        int u = dominant == 0 ? 1 : 0;
        int v = dominant == 2 ? 1 : 2;

        uint32_t index = static_cast<uint32_t>(mesh_.vertices.size() / 8);
        float vertex[8] = {
            static_cast<float>(position[0]), static_cast<float>(position[1]), static_cast<float>(position[2]),
            static_cast<float>(normal[0] / length), static_cast<float>(normal[1] / length),
            static_cast<float>(normal[2] / length),
            static_cast<float>((position[u] - grid_.min[u]) / extent),
            static_cast<float>((position[v] - grid_.min[v]) / extent)};
        mesh_.vertices.insert(mesh_.vertices.end(), vertex, vertex + 8);
        edgeVertices_.emplace(key, index);
        return index;
    }
};

int Fail(char* errorText, uint32_t errorCapacity, const char* message) {
    if (errorText != nullptr && errorCapacity > 0) std::snprintf(errorText, errorCapacity, "%s", message);
    return 1;
}

}  // namespace

ATS_API int ats_generate_v5(FieldCallback callback, void* context, const NativeSettings* settings,
                            AtsMesh** mesh, char* errorText, uint32_t errorCapacity) {
    if (errorText != nullptr && errorCapacity > 0) errorText[0] = '\0';
    if (mesh == nullptr) return Fail(errorText, errorCapacity, "No mesh handle to return.");
    *mesh = nullptr;
    if (callback == nullptr || settings == nullptr)
        return Fail(errorText, errorCapacity, "A field callback and settings are required.");

    const NativeSettings& s = *settings;
    const float lo[3] = {s.MinX, s.MinY, s.MinZ};
    const float hi[3] = {s.MaxX, s.MaxY, s.MaxZ};
    for (int axis = 0; axis < 3; ++axis) {
        if (!std::isfinite(lo[axis]) || !std::isfinite(hi[axis]) || !(hi[axis] > lo[axis]))
            return Fail(errorText, errorCapacity, "Mesh export bounds must be finite and three-dimensional.");
    }
    if (s.GridResolution <= 0) return Fail(errorText, errorCapacity, "Grid resolution must be positive.");
    if (!std::isfinite(s.MaxEdge) || s.MaxEdge < 0.0f)
        return Fail(errorText, errorCapacity, "Mesh edge length must be finite and nonnegative.");

    try {
        Grid grid;
        double largest = 0.0;
        for (int axis = 0; axis < 3; ++axis) largest = std::max(largest, double(hi[axis]) - lo[axis]);
        // The cell is the largest side over the resolution, or MaxEdge when that is finer.
        double cell = largest / s.GridResolution;
        if (s.MaxEdge > 0.0f) cell = std::min(cell, double(s.MaxEdge));
        for (int axis = 0; axis < 3; ++axis) {
            double size = double(hi[axis]) - lo[axis];
            double cells = std::max(2.0, std::ceil(size / cell - 1e-9));
            if (cells > 65535.0) return Fail(errorText, errorCapacity, "The mesh grid is too fine for the bounds.");
            grid.n[axis] = static_cast<int>(cells);
            grid.min[axis] = lo[axis];
            grid.max[axis] = hi[axis];
            grid.step[axis] = size / grid.n[axis];
        }

        grid.values.resize(static_cast<size_t>(grid.n[0] + 1) * (grid.n[1] + 1) * (grid.n[2] + 1));
        for (int k = 0; k <= grid.n[2]; ++k) {
            for (int j = 0; j <= grid.n[1]; ++j) {
                for (int i = 0; i <= grid.n[0]; ++i) {
                    float value = callback(static_cast<float>(grid.Coordinate(0, i)),
                                           static_cast<float>(grid.Coordinate(1, j)),
                                           static_cast<float>(grid.Coordinate(2, k)), context);
                    if (!std::isfinite(value))
                        return Fail(errorText, errorCapacity, "The scene field returned a nonfinite distance.");
                    // The outer layer counts as outside, so the surface closes at the bounds.
                    bool face = i == 0 || j == 0 || k == 0 || i == grid.n[0] || j == grid.n[1] || k == grid.n[2];
                    if (face && value < 0.0f) value = 0.0f;
                    grid.values[grid.Index(i, j, k)] = value;
                }
            }
        }

        AtsMesh* result = new AtsMesh();
        try {
            Mesher(grid, *result).Run();
        } catch (...) {
            delete result;
            throw;
        }
        *mesh = result;
        return 0;
    } catch (const std::exception& ex) {
        return Fail(errorText, errorCapacity, ex.what());
    } catch (...) {
        return Fail(errorText, errorCapacity, "Mesh generation failed.");
    }
}

ATS_API void ats_release(AtsMesh* mesh) { delete mesh; }

ATS_API int ats_mesh_counts(const AtsMesh* mesh, uint32_t* vertices, uint32_t* indices) {
    if (mesh == nullptr || vertices == nullptr || indices == nullptr) return 1;
    *vertices = static_cast<uint32_t>(mesh->vertices.size() / 8);
    *indices = static_cast<uint32_t>(mesh->indices.size());
    return 0;
}

ATS_API int ats_mesh_copy_vertices(const AtsMesh* mesh, float* vertices, uint32_t count) {
    if (mesh == nullptr || (vertices == nullptr && !mesh->vertices.empty()) || count < mesh->vertices.size()) return 1;
    if (!mesh->vertices.empty()) std::memcpy(vertices, mesh->vertices.data(), mesh->vertices.size() * sizeof(float));
    return 0;
}

ATS_API int ats_mesh_copy_indices(const AtsMesh* mesh, uint32_t* indices, uint32_t count) {
    if (mesh == nullptr || (indices == nullptr && !mesh->indices.empty()) || count < mesh->indices.size()) return 1;
    if (!mesh->indices.empty()) std::memcpy(indices, mesh->indices.data(), mesh->indices.size() * sizeof(uint32_t));
    return 0;
}
