# DS_support_functions.r: polygon and grid helpers shared by the data spatialization and
# shapefile to coordinates screens.

read.polygons <- function(file) {
  rgdal::readOGR(file, verbose = FALSE, stringsAsFactors = FALSE)
}

# Centroid (X, Y) of each polygon.
polygon.centroids <- function(polygons) {
  sp::coordinates(rgeos::gCentroid(polygons, byid = TRUE))
}

# Mean of the raster's cells whose centres lie in each polygon.
polygon.means <- function(polygons, grid) {
  as.vector(raster::extract(grid, polygons, fun = mean, na.rm = TRUE))
}

# The cells of a grid of cellsize over the polygons' extent (numbered row by row from the top
# left) whose centres lie in a polygon: cell number, centre X, Y and the polygon's index.
polygon.grid <- function(polygons, cellsize) {
  box <- sp::bbox(polygons)
  count <- pmax(1, ceiling((box[, 2] - box[, 1]) / cellsize))
  xy <- expand.grid(X = box[1, 1] + (seq_len(count[1]) - 0.5) * cellsize,
                    Y = box[2, 2] - (seq_len(count[2]) - 0.5) * cellsize)
  polygon <- sp::over(sp::SpatialPoints(xy, polygons@proj4string), as(polygons, "SpatialPolygons"))
  inside <- which(!is.na(polygon))
  data.frame(cell = inside, X = xy$X[inside], Y = xy$Y[inside], polygon = polygon[inside])
}
