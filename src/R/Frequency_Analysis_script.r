# Frequency analysis screen: distributions fitted to each station's annual maxima.
# Settings: Frequency_Analysisi.Renviron. Log: outputDir/Frequency_Analysis.log

source("MELRARIO_Lib.r")
settings.file <- "Frequency_Analysisi.Renviron"
s <- read.settings(settings.file,
                   c("inputDir", "outputDir", "sep.data", "StationName", "Pattern", "AddReturnPeriod",
                     "Type_Data", "Column_Data", "Display_Data", "Unit_Data", "Time_Interval"))
write.log <- log.writer(file.path(s$outputDir, "Frequency_Analysis.log"))

# A setting whose value is an R expression (c(...), numbers...), taken from the file's own line.
read.expression <- function(file, name) {
  lines <- readLines(file, warn = FALSE)
  line <- lines[trimws(sub("=.*", "", lines)) == name][1]
  if (is.na(line)) stop("Setting ", name, " not found in ", file)
  eval(parse(text = trimws(sub("^[^=]*=", "", line))))
}

# Annual maxima of a series.
annual.maxima <- function(series) {
  year <- as.integer(format(series$Date, "%Y"))
  maxima <- tapply(series$Value, year, period.value(fun = max))
  data.frame(Year = as.integer(names(maxima)), Value = as.vector(maxima))[!is.na(maxima), ]
}

# Gumbel distribution fitted by the method of moments; q gives the quantile of non-exceedance p.
gumbel.moments <- function(x) {
  alpha <- sqrt(6) * sd(x) / pi
  u <- mean(x) - 0.5772157 * alpha
  list(parameters = c(u = u, alpha = alpha),
       q = function(p) u - alpha * log(-log(p)),
       cdf = function(v) exp(-exp(-(v - u) / alpha)))
}

# Pearson III by the method of moments (mean, standard deviation, skewness g); the quantile is
# the shifted gamma's, mirrored for a negative skew.
pearson3 <- function(x) {
  n <- length(x); m <- mean(x); sdev <- sd(x)
  g <- n * sum((x - m)^3) / ((n - 1) * (n - 2) * sdev^3)
  shape <- 4 / g^2; scale <- abs(sdev * g / 2); location <- m - 2 * sdev / g
  list(parameters = c(location = location, shape = shape, scale = scale),
       q = function(p) if (g > 0) location + qgamma(p, shape, scale = scale) else location - qgamma(1 - p, shape, scale = scale),
       cdf = function(v) if (g > 0) pgamma(v - location, shape, scale = scale) else 1 - pgamma(location - v, shape, scale = scale))
}

fit.distribution <- function(name, x) {
  switch(name,
    Normal = list(parameters = c(mean = mean(x), sd = sd(x)),
                  q = function(p) qnorm(p, mean(x), sd(x)), cdf = function(v) pnorm(v, mean(x), sd(x))),
    LogNormal = list(parameters = c(meanlog = mean(log(x)), sdlog = sd(log(x))),
                     q = function(p) qlnorm(p, mean(log(x)), sd(log(x))),
                     cdf = function(v) plnorm(v, mean(log(x)), sd(log(x)))),
    GEV = {
      par <- fExtremes::gevFit(x, type = "pwm")@fit$par.ests
      list(parameters = par,
           q = function(p) fExtremes::qgev(p, xi = par[["xi"]], mu = par[["mu"]], beta = par[["beta"]])[1:length(p)],
           cdf = function(v) fExtremes::pgev(v, xi = par[["xi"]], mu = par[["mu"]], beta = par[["beta"]])[1:length(v)])
    },
    Gumbel = gumbel.moments(x),
    Exponential = {
      rate <- fitdistrplus::fitdist(x, "exp")$estimate[["rate"]]
      list(parameters = c(rate = rate), q = function(p) qexp(p, rate), cdf = function(v) pexp(v, rate))
    },
    PearsonIII = pearson3(x),
    LogPearsonIII = {
      f <- pearson3(log10(x))
      list(parameters = f$parameters, q = function(p) 10^f$q(p), cdf = function(v) f$cdf(log10(v)))
    })
}

run.process(write.log, {
  distributions <- setdiff(read.expression(settings.file, "Distribution"), "0")
  periods <- as.numeric(setdiff(read.expression(settings.file, "ReturnPeriod"), "0"))
  if (s$AddReturnPeriod != "") periods <- c(periods, as.numeric(s$AddReturnPeriod))
  periods <- sort(unique(periods))
  if (length(distributions) == 0 || length(periods) == 0) stop("No distribution or no return period chosen")
  stations <- read.stations(s$inputDir, s$Pattern, s$StationName, s$Column_Data, s$sep.data)
  pdf(file.path(s$outputDir, "Frequency_Analysis.pdf"))
  for (name in names(stations)) {
    maxima <- annual.maxima(stations[[name]])
    if (nrow(maxima) < 3) stop("Station ", name, " has fewer than three years of data")
    x <- maxima$Value
    quantiles <- data.frame(ReturnPeriod = periods)
    parameters <- NULL
    T.empirical <- (length(x) + 1) / rank(-x, ties.method = "first")
    plot(T.empirical, x, log = "x", xlim = range(c(T.empirical, periods)), pch = 19,
         main = paste(name, "- annual maxima"), xlab = "Return period [years]",
         ylab = paste0(s$Display_Data, " [", s$Unit_Data, "]"))
    Tc <- exp(seq(log(1.01), log(max(periods)), length.out = 100))
    for (i in seq_along(distributions)) {
      d <- distributions[i]
      fit <- fit.distribution(d, x)
      quantiles[[d]] <- signif(fit$q(1 - 1 / periods), 8)
      # Goodness of fit: the Kolmogorov-Smirnov distance between the fitted and empirical CDFs.
      ks <- suppressWarnings(ks.test(x, fit$cdf)$statistic)
      parameters <- rbind(parameters, data.frame(Distribution = d,
        Parameters = paste(names(fit$parameters), signif(fit$parameters, 8), sep = "=", collapse = " "),
        KS = signif(ks, 6)))
      lines(Tc, fit$q(1 - 1 / Tc), col = i + 1)
      write.log(name, ": ", d, " fitted, Kolmogorov-Smirnov D = ", signif(ks, 4))
    }
    legend("topleft", distributions, lty = 1, col = seq_along(distributions) + 1)
    out <- function(table, file) write.table(table, file.path(s$outputDir, paste0(name, file)),
                                             sep = s$sep.data, row.names = FALSE, quote = FALSE)
    out(quantiles, "_Quantiles.csv")
    out(parameters, "_Parameters.csv")
  }
  dev.off()
})
