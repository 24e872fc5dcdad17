# Drought_Lib.r: monthly totals, drought indices and index maps of the drought analysis screen.

# Monthly totals of a station series (Date, Value) for every month from its first to its last:
# Year, Month, Value (missing where the month has a missing value).
monthly.totals <- function(series) {
  key <- format(series$Date, "%Y-%m")
  totals <- tapply(series$Value, key, sum)
  months <- seq(as.Date(paste0(min(key), "-01")), as.Date(paste0(max(key), "-01")), by = "month")
  data.frame(Year = as.integer(format(months, "%Y")), Month = as.integer(format(months, "%m")),
             Value = as.vector(totals[format(months, "%Y-%m")]))
}

# SPI: a gamma distribution fitted to the reference's non-zero values (Thom's maximum likelihood
# estimate), with the share q of zeros: H(x) = q + (1 - q) G(x), mapped to the standard normal.
spi <- function(x, reference) {
  positive <- reference[reference > 0]
  q <- 1 - length(positive) / length(reference)
  A <- log(mean(positive)) - mean(log(positive))
  shape <- (1 + sqrt(1 + 4 * A / 3)) / (4 * A)
  qnorm(q + (1 - q) * pgamma(x, shape = shape, scale = mean(positive) / shape))
}

# PN: percent of the reference mean.
pn <- function(x, reference) 100 * x / mean(reference)

# RAI: 3 (x - mean) / (mean of the k highest - mean) above the mean, -3 (x - mean) / (mean of the
# k lowest - mean) below it; k is 10, or half the reference values where they are fewer than 20.
rai <- function(x, reference) {
  sorted <- sort(reference)
  k <- min(10, floor(length(sorted) / 2))
  m <- mean(sorted)
  ifelse(x >= m, 3 * (x - m) / (mean(tail(sorted, k)) - m), -3 * (x - m) / (mean(head(sorted, k)) - m))
}

# Deciles: the decile class (1 to 10) of the share of reference values at or below x.
deciles <- function(x, reference) pmax(1, ceiling(10 * ecdf(reference)(x)))

# The index of each month's value (x, with its calendar month) against the reference values of
# the same calendar month (in.reference: the months of the reference period).
drought.index <- function(index, x, month, in.reference) {
  fun <- switch(index, SPI = spi, PN = pn, RAI = rai, Deciles = deciles, stop("Unknown index: ", index))
  result <- rep(NA_real_, length(x))
  for (m in 1:12) {
    reference <- x[month == m & in.reference & !is.na(x)]
    at <- month == m & !is.na(x)
    if (length(reference) > 0) result[at] <- fun(x[at], reference)
  }
  # A value that is not finite (SPI of 0 mm where the reference has no zero) is missing.
  replace(result, !is.finite(result), NA)
}

# Cell centres (X, Y) of a grid of 100 columns of square cells over the extent (xmin, xmax, ymin,
# ymax), X varying fastest.
map.grid <- function(extent) {
  size <- (extent[2] - extent[1]) / 100
  expand.grid(X = extent[1] + (1:100 - 0.5) * size,
              Y = extent[3] + (seq_len(max(1, ceiling((extent[4] - extent[3]) / size))) - 0.5) * size)
}

# The stations' values interpolated at the grid's cells: inverse distance weighting with power
# idp, or ordinary kriging.
index.grid <- function(coords, values, grid, method, idp) {
  ok <- !is.na(values)
  if (!any(ok)) return(rep(NA_real_, nrow(grid)))
  points <- sp::SpatialPointsDataFrame(coords[ok, c("X", "Y")], data.frame(value = values[ok]))
  target <- sp::SpatialPoints(grid)
  estimate <- if (method == "Ordinary Kriging") {
    model <- suppressWarnings(gstat::fit.variogram(gstat::variogram(value ~ 1, points), gstat::vgm(c("Sph", "Exp", "Gau"))))
    gstat::krige(value ~ 1, points, target, model, debug.level = 0)
  } else {
    gstat::idw(value ~ 1, points, target, idp = idp, debug.level = 0)
  }
  estimate$var1.pred
}
