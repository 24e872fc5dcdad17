# Data spatialization screen: each sensor's station values interpolated on a grid over the
# polygons, written as a dataset of virtual stations (one per polygon, or one per grid cell).
# Settings: .Renviron. Log: outputDir/spatialization.log

source("interface_RS_functions.r")
source("preliminary_analysis_functions.r")
source("DS_support_functions.r")
settings.file <- ".Renviron"
readRenviron(settings.file)
outputDir <- Sys.getenv("outputDir")
write.log <- log.writer(file.path(outputDir, "spatialization.log"))

# A date setting written d-m-yyyy h:m; empty gives NA.
setting.date <- function(name) {
  text <- Sys.getenv(name)
  if (text == "") NA else as.POSIXct(text, tz = "UTC", format = "%d-%m-%Y %H:%M")
}

inverse.distance <- function(distances, values, exponent) {
  weights <- 1 / pmax(distances, 1e-9)^exponent
  as.vector(weights %*% values / rowSums(weights))
}

# Kriging of the values at the cells; with drift, the elevation Z is the trend (universal kriging).
kriging <- function(stations, values, cells, drift) {
  if (var(values) == 0) return(rep(values[1], nrow(cells)))
  formula <- if (drift) value ~ Z else value ~ 1
  points <- sp::SpatialPointsDataFrame(stations[, c("X", "Y")], data.frame(Z = stations$Z, value = values))
  target <- sp::SpatialPointsDataFrame(cells[, c("X", "Y")], data.frame(Z = cells$Z))
  model <- suppressWarnings(gstat::fit.variogram(gstat::variogram(formula, points), gstat::vgm(c("Sph", "Exp", "Gau"))))
  gstat::krige(formula, points, target, model, debug.level = 0)$var1.pred
}

# The values at the cells from one time step's station values; missing station values are left out.
interpolate <- function(values, method, stations, cells, distances, drift) {
  ok <- !is.na(values)
  if (!any(ok)) return(rep(NA_real_, nrow(cells)))
  switch(method,
         "Thiessen" = values[ok][max.col(-distances[, ok, drop = FALSE], ties.method = "first")],
         "IDW | exponent = 1" = inverse.distance(distances[, ok, drop = FALSE], values[ok], 1),
         "IDW | exponent = 2" = inverse.distance(distances[, ok, drop = FALSE], values[ok], 2),
         "Kriging" = , "Universal Kriging" = kriging(stations[ok, ], values[ok], cells, drift),
         stop("Unknown interpolation method: ", method))
}

run.process(write.log, {
  methods <- read.expression(settings.file, "interpol.methods")
  use.elevation <- read.expression(settings.file, "use.elevation")
  gridsize <- read.expression(settings.file, "gridsize")
  aggregate <- read.expression(settings.file, "kAggregate")
  polygons <- read.polygons(Sys.getenv("fName.polygons"))
  data <- read.dataset(Sys.getenv("fName.dataset"))
  write.log("Dataset: ", nrow(data$stations), " stations, ", nrow(data$series), " series")
  values <- select.period(data$values, setting.date("date.start"), setting.date("date.end"))
  write.log("Period: ", format(min(values$Date)), " to ", format(max(values$Date)), ", ",
            sum(value.errors(as.matrix(values[-1]))), " missing values")
  cells <- polygon.grid(polygons, gridsize)
  if (nrow(cells) == 0) stop("No grid cell centre lies in the polygons: choose a smaller grid size")
  elevation <- Sys.getenv("fName.elevation")
  cells$Z <- if (elevation == "") NA_real_ else raster::extract(raster::raster(elevation), cells[, c("X", "Y")])
  write.log("Grid: ", nrow(cells), " cells of ", gridsize)
  groups <- factor(cells$polygon, levels = seq_along(polygons))
  if (aggregate) {
    field <- Sys.getenv("vs.names")
    xy <- polygon.centroids(polygons)
    virtual <- data.frame(name = if (field == "[Index]") seq_along(polygons) else polygons@data[[field]],
                          X = xy[, 1], Y = xy[, 2], Z = as.vector(tapply(cells$Z, groups, mean)),
                          stringsAsFactors = FALSE)
  } else {
    virtual <- data.frame(name = cells$cell, X = cells$X, Y = cells$Y, Z = cells$Z)
  }
  virtual$name <- as.character(virtual$name)
  output <- list(stations = virtual, series = NULL, values = values["Date"])
  for (sensor in c("P", "T", "ETP")) {
    columns <- which(data$series$sensor == sensor)
    if (methods[[sensor]] == "No interpolation" || length(columns) == 0) next
    stations <- data$stations[match(data$series$station[columns], data$stations$name), ]
    distances <- sqrt(outer(cells$X, stations$X, "-")^2 + outer(cells$Y, stations$Y, "-")^2)
    drift <- methods[[sensor]] == "Universal Kriging" || use.elevation[[sensor]]
    station.values <- as.matrix(values[columns + 1])
    grid <- vapply(seq_len(nrow(values)), function(t)
      interpolate(station.values[t, ], methods[[sensor]], stations, cells, distances, drift), numeric(nrow(cells)))
    grid <- matrix(grid, nrow = nrow(cells))
    # With aggregation, each polygon's value is the mean of its cells.
    if (aggregate) grid <- apply(grid, 2, function(cell.values) tapply(cell.values, groups, mean))
    grid <- matrix(grid, nrow = nrow(virtual))
    output$values <- cbind(output$values, t(grid))
    output$series <- rbind(output$series, data.frame(station = virtual$name, sensor = sensor,
                                                     unit = data$series$unit[columns[1]],
                                                     interpolation = methods[[sensor]], stringsAsFactors = FALSE))
    write.log(sensor, ": ", length(columns), " stations, ", methods[[sensor]])
  }
  if (is.null(output$series)) stop("No sensor to interpolate: each has No interpolation or no series")
  write.dataset(file.path(outputDir, Sys.getenv("outputName")), output)
  write.log("Dataset written: ", file.path(outputDir, Sys.getenv("outputName")))
})
